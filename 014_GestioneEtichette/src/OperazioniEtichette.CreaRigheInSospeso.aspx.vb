' Builds the pending ("in sospeso") label rows for one line of a source document: a supplier
' delivery note, a sales picking, a sales delivery note, a sales invoice, a production deposit, an
' inventory line or a stock movement. The request gives the line key, the label type and an
' optional capacity per label. Inside one ODBC transaction the method first deletes the pending
' labels already linked to that line and label type. It then loads the line and splits its
' quantity into labels of at most that capacity, either as one pool or lot by lot. If any step
' fails, the whole transaction is rolled back, so old labels are never lost without new ones
' replacing them.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Random
Imports System.Security.Cryptography
Imports PWKernel.FunzioniControlloQualita
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniDDTFornitore
Imports PWKernel.FunzioniDDTVendita
Imports PWKernel.FunzioniAllestimentiVendita
Imports PWKernel.FunzioniFattureVendita
Imports PWKernel.FunzioniMagazzino
Imports Siberix.ReportWriter
Imports OnBarcode.Barcode
Imports PWKernel.FunzioniRubrica

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl
#Region "sh_etichette_inSospeso"
    ''' <summary>
    ''' Reads every input from the page Request and returns nothing. Failures are not passed to the
    ''' caller: the catch block rolls back and logs them, so the caller cannot tell success from
    ''' failure. Every FunzioniEtichette, document and quality-control call gets the same connection
    ''' and transaction, so the deletion and all the insertions commit or roll back together.
    ''' </summary>
    Private Sub CreaRigheInSospeso()
        Dim dbConnection As New OdbcConnection
        ' Starts as Nothing so the catch block can tell whether a transaction was ever begun, for
        ' example when Open itself fails.
        Dim dbTransaction As OdbcTransaction = Nothing

        Try
            dbConnection.ConnectionString = Login.DBAziendaString

            dbConnection.Open()
            ' The transaction must exist before any delete or insert, because every later call
            ' takes it and the final Commit depends on it.
            dbTransaction = dbConnection.BeginTransaction

            ' A missing or blank key stays 0. A non-numeric value makes CType throw, which goes to
            ' the rollback and log path.
            Dim rigariferimento As Integer = 0
            If If(Request("rigariferimento"), "").Trim <> "" Then
                rigariferimento = CType(Request("rigariferimento"), Integer)
            End If
            Dim testatariferimento As Integer = 0
            If If(Request("testatariferimento"), "").Trim <> "" Then
                testatariferimento = CType(Request("testatariferimento"), Integer)
            End If
            ' Integer.Parse throws on a missing or blank "tabattuale", so the label type is
            ' mandatory even though the next lines test it for blank again. The same integer is
            ' the CODICE key used to look up the label definition below.
            Dim tabattuale As TipoEtichetta = CType(Integer.Parse(If(Request("tabattuale"), "").Trim), TipoEtichetta)
            ' Stays False unless the label definition says its labels follow a lot. Only then do
            ' the picking-based branches split labels per lot.
            Dim utilizzaQCProd As Boolean = False
            Dim soggettoalotto As String
            If If(Request("tabattuale"), "").Trim <> "" Then
                ' The "& """ turns a null database value into an empty string before it is trimmed
                ' and parsed.
                soggettoalotto = Utility.GetCodeValue(Login.DBAziendaString, "an_etichette", Integer.Parse(If(Request("tabattuale"), "").Trim), "CODICE", "SOGGETTOALOTTO") & ""
                ' Boolean.Parse accepts only "True" or "False" in any letter case. Any other
                ' non-blank text throws and aborts the whole operation.
                If (If(soggettoalotto, "").Trim <> "") AndAlso (Boolean.Parse(soggettoalotto)) Then
                    utilizzaQCProd = True
                End If
            End If
            ' Both values are reset inside each Case before use. Each label gets at most
            ' capacitaetichette, and quantitatotale is consumed as labels are inserted.
            Dim capacitaetichette As Decimal = 0
            Dim quantitatotale As Decimal = 0
            ' The raw request value is compared with each TipoRiferimento member. A value that
            ' matches no Case skips straight to Commit with no labels deleted or created.
            Select Case Request("tiporigariferimento")
                Case TipoRiferimento.Acquisto
                    ' Deleting this line's existing pending labels of the current type first makes
                    ' the operation repeatable. Running it twice replaces the labels instead of
                    ' doubling them.
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.Acquisto, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaDDT As PWKernel.FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(dbConnection, dbTransaction, rigariferimento)
                    ' A key of 0 or less means the line was not found. Throwing here also undoes
                    ' the deletion just made.
                    If (RigaDDT.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaDDTFornitore")
                    quantitatotale = RigaDDT.Quantita
                    ' The default capacity is the whole quantity, so with no "capacitaetichette"
                    ' parameter the line yields a single label.
                    capacitaetichette = quantitatotale
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    End If
                    ' A zero or negative capacity would make the split loop below never shrink the
                    ' remaining quantity, so it falls back to one label for the whole amount.
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    ' Document dates are stored as yyyyMMdd text. The label gets only month and
                    ' four-digit year, separated by "/". A value in another format makes
                    ' ParseExact throw.
                    Dim datadocumento As String = DateTime.ParseExact((RigaDDT.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' Splits the quantity into full-capacity labels plus one remainder label. For
                    ' example, 25 with capacity 10 gives 10, 10 and 5, while 20 with capacity 10
                    ' gives 10 and then 10 through the Else branch, because 10 > 10 is false. A
                    ' quantity of zero or less creates no labels.
                    Do While quantitatotale > 0
                        If quantitatotale > capacitaetichette Then
                            ' InserisciEtichetta_InSospeso returns a key greater than zero on
                            ' success. Any other result aborts and rolls back every label inserted
                            ' so far.
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, RigaDDT.ChiaveTestataLotto, RigaDDT.UnitaMisura, capacitaetichette, TipoRiferimento.Acquisto, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.Fornitore, datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale -= capacitaetichette
                        Else
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, RigaDDT.ChiaveTestataLotto, RigaDDT.UnitaMisura, quantitatotale, TipoRiferimento.Acquisto, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.Fornitore, datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            ' Setting the remainder to zero ends the loop after the last, possibly
                            ' partial, label.
                            quantitatotale = 0
                        End If
                    Loop
                ' Picking lines can carry quality-control withdrawals. These decide whether labels
                ' are created per lot or as one pool with no lot.
                Case TipoRiferimento.Allestimento
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.Allestimento, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaAllestimento As RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(dbConnection, dbTransaction, rigariferimento)
                    If (RigaAllestimento.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    ' The picking date becomes the month/year shown on each label.
                    Dim datadocumento As String = DateTime.ParseExact((RigaAllestimento.DataAllestimento), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' Loads the withdrawals recorded for this picking line in its warehouse. They
                    ' are used only when the label type follows a lot.
                    Dim Prelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(dbConnection, dbTransaction, TipoDestinazionePrelievo.Spedizione, RigaAllestimento.Chiave, RigaAllestimento.Magazzino)
                    quantitatotale = RigaAllestimento.Quantita
                    capacitaetichette = quantitatotale
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    ' The lot branch runs only when withdrawals exist and the label type follows a
                    ' lot. Otherwise the line quantity is labelled with lot key 0.
                    If ((Not (Prelievi Is Nothing)) AndAlso (Prelievi.Count > 0)) AndAlso (utilizzaQCProd) Then
                        ' Withdrawals from the same lot are summed under that lot key. For
                        ' example, lot A 4, lot B 6 and lot A 3 become A = 7 and B = 6, so each
                        ' lot is split once rather than per withdrawal.
                        Dim HPrelievi As New Hashtable
                        For Each elemPrelievo As Prelievo In Prelievi
                            If HPrelievi.ContainsKey(elemPrelievo.ChiaveTestataLotto) Then
                                HPrelievi(elemPrelievo.ChiaveTestataLotto) += elemPrelievo.Quantita
                            Else
                                HPrelievi.Add(elemPrelievo.ChiaveTestataLotto, elemPrelievo.Quantita)
                            End If
                        Next
                        ' Hashtable enumeration order is not defined, so the order in which lots
                        ' receive labels may vary between runs.
                        Dim colofL As System.Collections.IEnumerator = HPrelievi.GetEnumerator
                        While colofL.MoveNext
                            ' In this branch each lot's summed withdrawal quantity is labelled,
                            ' not the line's own Quantita. With capacity 5, the example above
                            ' gives lot A labels of 5 and 2 and lot B labels of 5 and 1.
                            Dim quantitat As Decimal = colofL.Current.value
                            Do While quantitat > 0
                                If quantitat > capacitaetichette Then
                                    ' The dictionary key, a ChiaveTestataLotto, is passed as the
                                    ' label's lot, so each label belongs to exactly one lot.
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaAllestimento.Prodotto, colofL.Current.key, RigaAllestimento.UnitaMisura, capacitaetichette, TipoRiferimento.Allestimento, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat -= capacitaetichette
                                Else
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaAllestimento.Prodotto, colofL.Current.key, RigaAllestimento.UnitaMisura, quantitat, TipoRiferimento.Allestimento, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat = 0
                                End If
                            Loop
                        End While
                    Else
                        ' No withdrawals, or a label type without lots: the whole line quantity is
                        ' split with lot key 0 passed to the insert.
                        Do While quantitatotale > 0
                            If quantitatotale > capacitaetichette Then
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaAllestimento.Prodotto, 0, RigaAllestimento.UnitaMisura, capacitaetichette, TipoRiferimento.Allestimento, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale -= capacitaetichette
                            Else
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaAllestimento.Prodotto, 0, RigaAllestimento.UnitaMisura, quantitatotale, TipoRiferimento.Allestimento, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale = 0
                            End If
                        Loop
                    End If
                ' Same flow as the picking case, but the withdrawals are looked up with the sales
                ' delivery note destination and the party passed to the labels is the note's
                ' holder code.
                Case TipoRiferimento.DDTVendita
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.DDTVendita, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaDDT As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(dbConnection, dbTransaction, rigariferimento)
                    If (RigaDDT.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaDDTVendita")
                    Dim datadocumento As String = DateTime.ParseExact((RigaDDT.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim Prelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(dbConnection, dbTransaction, TipoDestinazionePrelievo.DDTVendita, RigaDDT.Chiave, RigaDDT.Magazzino)
                    quantitatotale = RigaDDT.Quantita
                    capacitaetichette = quantitatotale
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    ' Withdrawals are summed per lot exactly as for pickings before each lot's
                    ' total is split by capacity.
                    If ((Not (Prelievi Is Nothing)) AndAlso (Prelievi.Count > 0)) AndAlso (utilizzaQCProd) Then
                        Dim HPrelievi As New Hashtable
                        For Each elemPrelievo As Prelievo In Prelievi
                            If HPrelievi.ContainsKey(elemPrelievo.ChiaveTestataLotto) Then
                                HPrelievi(elemPrelievo.ChiaveTestataLotto) += elemPrelievo.Quantita
                            Else
                                HPrelievi.Add(elemPrelievo.ChiaveTestataLotto, elemPrelievo.Quantita)
                            End If
                        Next
                        Dim colofL As System.Collections.IEnumerator = HPrelievi.GetEnumerator
                        While colofL.MoveNext
                            Dim quantitat As Decimal = colofL.Current.value
                            Do While quantitat > 0
                                If quantitat > capacitaetichette Then
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, colofL.Current.key, RigaDDT.UnitaMisura, capacitaetichette, TipoRiferimento.DDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat -= capacitaetichette
                                Else
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, colofL.Current.key, RigaDDT.UnitaMisura, quantitat, TipoRiferimento.DDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat = 0
                                End If
                            Loop
                        End While
                    Else
                        ' Without lot-based withdrawals the note quantity is split with lot key 0.
                        Do While quantitatotale > 0
                            If quantitatotale > capacitaetichette Then
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, 0, RigaDDT.UnitaMisura, capacitaetichette, TipoRiferimento.DDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale -= capacitaetichette
                            Else
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaDDT.Prodotto, 0, RigaDDT.UnitaMisura, quantitatotale, TipoRiferimento.DDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale = 0
                            End If
                        Loop
                    End If
                ' This case has an empty body: this reference type deletes and creates nothing,
                ' and the transaction commits unchanged.
                Case TipoRiferimento.DDTTrasferimento
                Case TipoRiferimento.FatturaVendita
                    ' Invoice lines follow the same delete, load, withdrawals and split sequence,
                    ' keyed by the invoice line, with the invoice date and holder code.
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.FatturaVendita, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaFattura As RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(dbConnection, dbTransaction, rigariferimento)
                    If (RigaFattura.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                    Dim datadocumento As String = DateTime.ParseExact((RigaFattura.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim Prelievi As ArrayList = FunzioniControlloQualita.RecuperaPrelievi(dbConnection, dbTransaction, TipoDestinazionePrelievo.FatturaVendita, RigaFattura.Chiave, RigaFattura.Magazzino)
                    quantitatotale = RigaFattura.Quantita
                    capacitaetichette = quantitatotale
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    ' With withdrawals and a lot-tracked label type, each lot's summed quantity
                    ' gets its own labels. Otherwise the invoice quantity is split with lot key 0
                    ' below.
                    If ((Not (Prelievi Is Nothing)) AndAlso (Prelievi.Count > 0)) AndAlso (utilizzaQCProd) Then
                        Dim HPrelievi As New Hashtable
                        For Each elemPrelievo As Prelievo In Prelievi
                            If HPrelievi.ContainsKey(elemPrelievo.ChiaveTestataLotto) Then
                                HPrelievi(elemPrelievo.ChiaveTestataLotto) += elemPrelievo.Quantita
                            Else
                                HPrelievi.Add(elemPrelievo.ChiaveTestataLotto, elemPrelievo.Quantita)
                            End If
                        Next
                        Dim colofL As System.Collections.IEnumerator = HPrelievi.GetEnumerator
                        While colofL.MoveNext
                            Dim quantitat As Decimal = colofL.Current.value
                            Do While quantitat > 0
                                If quantitat > capacitaetichette Then
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaFattura.Prodotto, colofL.Current.key, RigaFattura.UnitaMisura, capacitaetichette, TipoRiferimento.FatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat -= capacitaetichette
                                Else
                                    If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaFattura.Prodotto, colofL.Current.key, RigaFattura.UnitaMisura, quantitat, TipoRiferimento.FatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, datadocumento) <= 0) Then
                                        Throw New Exception("er_InserisciEtichetta_InSospeso")
                                    End If
                                    quantitat = 0
                                End If
                            Loop
                        End While
                    Else
                        ' Same remainder split as the other cases: full-capacity labels first,
                        ' then one label for what is left.
                        Do While quantitatotale > 0
                            If quantitatotale > capacitaetichette Then
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaFattura.Prodotto, 0, RigaFattura.UnitaMisura, capacitaetichette, TipoRiferimento.FatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale -= capacitaetichette
                            Else
                                If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaFattura.Prodotto, 0, RigaFattura.UnitaMisura, quantitatotale, TipoRiferimento.FatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, datadocumento) <= 0) Then
                                    Throw New Exception("er_InserisciEtichetta_InSospeso")
                                End If
                                quantitatotale = 0
                            End If
                        Loop
                    End If
                ' Here rigariferimento is a production deposit key. The order is reached through
                ' the deposit's ChiaveOrdine, and the deposit's quantity is what gets labelled.
                Case TipoRiferimento.OrdineProduzione
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.OrdineProduzione, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim Versamento As VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(dbConnection, dbTransaction, rigariferimento)
                    If (Versamento.Chiave <= 0) Then Throw New Exception("er_RecuperaVersamentoProduzione")
                    Dim rigaOrdine As OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(dbConnection, dbTransaction, Versamento.ChiaveOrdine)
                    ' The month/year on the labels comes from the production order date, not the
                    ' deposit.
                    If (rigaOrdine.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    Dim datadocumento As String = DateTime.ParseExact((rigaOrdine.DataOrdine), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    'crea etichetta di produzione
                    Dim LottoProduzione As TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(dbConnection, dbTransaction, rigaOrdine.CodiceProdotto, TipoLotto.ProduzioneMagazzino, rigaOrdine.NumeroOrdine)
                    ' The production lot is looked up by product, warehouse-production lot type
                    ' and the order number as external lot code. If no lot exists, the operation
                    ' stops before any label is created.
                    If (LottoProduzione.Chiave <= 0) Then Throw New Exception("er_RecuperaTestataLottoDaLottoEsterno")
                    quantitatotale = Versamento.Quantita
                    ' Unlike the earlier cases, the default is set in the Else branch, with the
                    ' same outcome: no parameter means one label for the whole deposit.
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    Else
                        capacitaetichette = quantitatotale
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    Do While quantitatotale > 0
                        If quantitatotale > capacitaetichette Then
                            ' Every label carries the production lot. The deposit key is passed as
                            ' the line reference, the order key as the document, and an empty
                            ' string as the party.
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, rigaOrdine.CodiceProdotto, LottoProduzione.Chiave, rigaOrdine.UnitaMisura, capacitaetichette, TipoRiferimento.OrdineProduzione, Versamento.Chiave, rigaOrdine.Chiave, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale -= capacitaetichette
                        Else
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, rigaOrdine.CodiceProdotto, LottoProduzione.Chiave, rigaOrdine.UnitaMisura, quantitatotale, TipoRiferimento.OrdineProduzione, Versamento.Chiave, rigaOrdine.Chiave, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale = 0
                        End If
                    Loop
                ' Inventory lines have no parent document, so 0 is passed as the document key and
                ' an empty string as the party.
                Case TipoRiferimento.InventarioMagazzino
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.InventarioMagazzino, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaInventario As RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(dbConnection, dbTransaction, rigariferimento)
                    If (RigaInventario.Chiave <= 0) Then Throw New Exception("er_RecuperaRigaInventario")
                    ' Stays empty when the lot date is not a valid date, so such labels get no
                    ' month/year instead of failing in ParseExact.
                    Dim datadocumento As String = ""
                    If Utility.IsDate(RigaInventario.DataLotto) Then
                        datadocumento = DateTime.ParseExact((RigaInventario.DataLotto), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    End If
                    ' The inventory line has no unit of measure of its own. The product's UM is
                    ' read from the product master by connection string, not through the open
                    ' transaction.
                    Dim UM As String = Utility.GetCodeValue(Login.DBAziendaString, "an_prod", RigaInventario.CodiceProdotto, "CODICE", "UM")
                    quantitatotale = RigaInventario.Quantita
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    Else
                        capacitaetichette = quantitatotale
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    Do While quantitatotale > 0
                        If quantitatotale > capacitaetichette Then
                            ' Labels take the lot already linked to the inventory line,
                            ' ChiaveTestataLottoEsistente.
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaInventario.CodiceProdotto, RigaInventario.ChiaveTestataLottoEsistente, UM, capacitaetichette, TipoRiferimento.InventarioMagazzino, RigaInventario.Chiave, 0, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale -= capacitaetichette
                        Else
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaInventario.CodiceProdotto, RigaInventario.ChiaveTestataLottoEsistente, UM, quantitatotale, TipoRiferimento.InventarioMagazzino, RigaInventario.Chiave, 0, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale = 0
                        End If
                    Loop
                ' Stock movements are labelled like inventory lines: with the movement's own lot
                ' and unit, document key 0 and no party.
                Case TipoRiferimento.MovimentoMagazzino
                    If Not (FunzioniEtichette.EliminaEtichetteTipo_InSospeso_DaRiferimento(dbConnection, dbTransaction, TipoRiferimento.MovimentoMagazzino, rigariferimento, tabattuale)) Then Throw New Exception("er_EliminaEtichette_InSospeso_DaRiferimento")
                    Dim RigaMovimento As MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(dbConnection, dbTransaction, rigariferimento)
                    If (RigaMovimento.Chiave <= 0) Then Throw New Exception("er_RecuperaMovimentoMagazzino")
                    ' Unlike the inventory case there is no date check, so a movement date that is
                    ' not in yyyyMMdd form aborts the operation.
                    Dim datadocumento As String = DateTime.ParseExact((RigaMovimento.Data), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    quantitatotale = RigaMovimento.Quantita
                    If If(Request("capacitaetichette"), "") <> "" Then
                        capacitaetichette = CType(Request("capacitaetichette"), Decimal)
                    Else
                        capacitaetichette = quantitatotale
                    End If
                    If capacitaetichette <= 0 Then capacitaetichette = quantitatotale
                    Do While quantitatotale > 0
                        If quantitatotale > capacitaetichette Then
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaMovimento.Prodotto, RigaMovimento.ChiaveTestataLotto, RigaMovimento.UnitaMisura, capacitaetichette, TipoRiferimento.MovimentoMagazzino, RigaMovimento.Chiave, 0, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale -= capacitaetichette
                        Else
                            If (FunzioniEtichette.InserisciEtichetta_InSospeso(dbConnection, dbTransaction, tabattuale, RigaMovimento.Prodotto, RigaMovimento.ChiaveTestataLotto, RigaMovimento.UnitaMisura, quantitatotale, TipoRiferimento.MovimentoMagazzino, RigaMovimento.Chiave, 0, "", datadocumento) <= 0) Then
                                Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                            quantitatotale = 0
                        End If
                    Loop
            End Select

            ' Only reached when every delete and insert succeeded. The earlier deletion and all
            ' new labels become visible together.
            dbTransaction.Commit()

            dbConnection.Close()

        Catch ex As Exception
            ' Rolls back only if a transaction was started. A failure while opening the connection
            ' leaves it as Nothing.
            If (Not (dbTransaction Is Nothing)) Then dbTransaction.Rollback()
            ' The exception is logged with the current user and then swallowed, so the page goes
            ' on as if the call had returned normally.
            Utility.LogRecord(ex, Login.Utente)

        Finally
            ' Closes the connection when an exception left it open. After a successful run it was
            ' already closed above.
            If (Not dbConnection.State = ConnectionState.Closed) Then
                dbConnection.Close()
            End If
        End Try
    End Sub
#End Region
End Class
