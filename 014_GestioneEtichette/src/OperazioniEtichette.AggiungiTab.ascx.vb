' Queues pending labels for one source record chosen by the request. Request fields select the
' label type, the kind of source record, and its row or header key. The matching source record is
' loaded through one ODBC connection and transaction, and its yyyyMMdd date becomes an MM/yyyy
' label date. For sales allotment, sales DDT and sales invoice rows, quality-control picks are
' grouped by lot so that one label is queued per lot. Every insert is committed together, or
' rolled back together when any lookup or insert fails.
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniEtichette
Imports PWKernel.FunzioniAnagraficheGenerali
Imports System.Globalization
Imports System.Drawing
Imports System.Data
Imports OnBarcode.Barcode
Imports OnBarcode.Barcode.Option
Imports System.Web.UI.WebControls


Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Variabili Generali"

#End Region


    ''' <summary>
    ''' Queues the pending labels for the source line named in the request, all in one transaction.
    ''' On any failure the error is logged and rolled back, then shown in an error window so the
    ''' user knows that it failed.
    ''' </summary>
    Private Sub AggiungiTab()

        ' Created outside the Try so that the Finally block can still inspect and close it after
        ' any failure.
        Dim cn As New Odbc.OdbcConnection

        ' Starts as Nothing so the Catch block can tell whether BeginTransaction was reached
        ' before it tries a rollback.
        Dim Trans As Data.Odbc.OdbcTransaction = Nothing


        Try
            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' Every lookup and insert below receives both cn and Trans, so all labels queued by
            ' one call are committed or discarded as a unit.
            Trans = cn.BeginTransaction


            ' Appending "" turns a missing request field into an empty string, and Integer.Parse
            ' then throws FormatException on empty or non-numeric text. That exception lands in
            ' the Catch like any other failure.
            Dim TipoEtichetta As PWKernel.FunzioniEtichette.TipoEtichetta = Integer.Parse(CStr(Request("tabattuale") & "").Trim)
            Dim RigaRiferimento As Integer = 0
            ' A missing or blank rigariferimento leaves the key at 0, while text that is not
            ' numeric makes CInt throw.
            If CStr(Request("rigariferimento") & "").Trim <> "" Then
                RigaRiferimento = CInt(Request("rigariferimento"))
            End If
            ' Only the sales DDT case reads this header key, and it does so only when no row key
            ' was supplied.
            Dim TestataRiferimento As Integer = 0
            If CStr(Request("testatariferimento") & "").Trim <> "" Then
                TestataRiferimento = CInt(Request("testatariferimento"))
            End If

            ' The request value is compared with each enum member. A value that matches no case
            ' inserts nothing, and the transaction is still committed.
            Select Case Request("tiporigariferimento")

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTFornitore
                    ' A supplier DDT row yields exactly one label, using the row's own lot, unit
                    ' and quantity, with the supplier as the party.
                    Dim RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(cn, Trans, RigaRiferimento, False, 0)
                    ' A key of 0 or less means the row was not found. The thrown text is a message
                    ' code that only reaches the log, because the user sees a fixed code.
                    If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")

                    ' DataDDT must be exactly eight digits in yyyyMMdd form. The day is dropped
                    ' and only the month and four-digit year remain. A malformed value throws and
                    ' rolls everything back.
                    Dim DataEtichetta As String = DateTime.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' A result of 0 or less from the insert is treated as failure and aborts the
                    ' whole transaction.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaDDT.Prodotto, RigaDDT.ChiaveTestataLotto, RigaDDT.UnitaMisura, RigaDDT.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTFornitore, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.Fornitore, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita

                    Dim RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(cn, Trans, RigaRiferimento, False, 0)
                    If RigaAllestimento.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")

                    Dim DataEtichetta As String = DateTime.ParseExact(RigaAllestimento.DataAllestimento, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' These are the quality-control picks recorded against this allotment row in
                    ' its warehouse. They decide how many labels are created.
                    Dim PrelieviAllestimento = FunzioniControlloQualita.RecuperaPrelievi(cn, Trans, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.ClienteAllestimento, RigaAllestimento.Chiave, RigaAllestimento.Magazzino, 0)
                    If Not PrelieviAllestimento Is Nothing Then
                        If PrelieviAllestimento.Count > 0 Then
                            ' Pick quantities are summed per lot header key. For example, picks of
                            ' 2 and 3 from lot 7 and 1 from lot 9 give two labels: lot 7 with
                            ' quantity 5 and lot 9 with quantity 1.
                            Dim Lotti As New Hashtable
                            For Each PrelievoAllestimento As PWKernel.FunzioniControlloQualita.Prelievo In PrelieviAllestimento
                                If Lotti.ContainsKey(PrelievoAllestimento.ChiaveTestataLotto) Then
                                    ' The Hashtable stores Object values, so this addition relies
                                    ' on late binding.
                                    Lotti(PrelievoAllestimento.ChiaveTestataLotto) += PrelievoAllestimento.Quantita
                                Else
                                    Lotti.Add(PrelievoAllestimento.ChiaveTestataLotto, PrelievoAllestimento.Quantita)
                                End If
                            Next
                            ' Each entry is a DictionaryEntry. Hashtable order is not the pick
                            ' order, so labels for different lots may be inserted in any order.
                            For Each CoppiaChiaveQuantita In Lotti
                                If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaAllestimento.Prodotto, CoppiaChiaveQuantita.key, RigaAllestimento.UnitaMisura, CoppiaChiaveQuantita.value, PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                            Next
                        Else
                            ' With no picks, one label is queued with lot 0 and the row's full
                            ' quantity.
                            If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaAllestimento.Prodotto, 0, RigaAllestimento.UnitaMisura, RigaAllestimento.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                        End If
                    Else
                        ' A Nothing result gets the same single lot-less label as an empty list.
                        If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaAllestimento.Prodotto, 0, RigaAllestimento.UnitaMisura, RigaAllestimento.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita, RigaAllestimento.Chiave, RigaAllestimento.ChiaveAllestimento, RigaAllestimento.CodiceElemento, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                    End If

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita

                    ' A row key takes precedence. The header branch is used only when the row key
                    ' is 0 and a header key was given. If both keys are 0, nothing is inserted.
                    If RigaRiferimento > 0 Then

                        Dim RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(cn, Trans, RigaRiferimento, False, 0)
                        If RigaDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")

                        Dim DataEtichetta As String = DateTime.ParseExact(RigaDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                        ' Picks are looked up with the DDT destination kind, so only picks
                        ' recorded against this sales DDT row are grouped.
                        Dim PrelieviDDT = FunzioniControlloQualita.RecuperaPrelievi(cn, Trans, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.ClienteDDT, RigaDDT.Chiave, RigaDDT.Magazzino, 0)
                        If Not PrelieviDDT Is Nothing Then
                            If PrelieviDDT.Count > 0 Then
                                ' Same per-lot summing as the allotment case. Each distinct lot
                                ' becomes one label carrying the summed quantity.
                                Dim Lotti As New Hashtable
                                For Each Prelievo As PWKernel.FunzioniControlloQualita.Prelievo In PrelieviDDT
                                    If Lotti.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                                        Lotti(Prelievo.ChiaveTestataLotto) += Prelievo.Quantita
                                    Else
                                        Lotti.Add(Prelievo.ChiaveTestataLotto, Prelievo.Quantita)
                                    End If
                                Next
                                For Each CoppiaChiaveQuantita In Lotti
                                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaDDT.Prodotto, CoppiaChiaveQuantita.key, RigaDDT.UnitaMisura, CoppiaChiaveQuantita.value, PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                                Next
                            Else
                                ' No picks means a single label with lot 0 and the row's own
                                ' quantity.
                                If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaDDT.Prodotto, 0, RigaDDT.UnitaMisura, RigaDDT.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                            End If
                        Else
                            If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaDDT.Prodotto, 0, RigaDDT.UnitaMisura, RigaDDT.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita, RigaDDT.Chiave, RigaDDT.ChiaveDDT, RigaDDT.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                        End If

                    ElseIf TestataRiferimento > 0 Then

                        ' With only a header, the label carries no product, lot, unit or quantity,
                        ' and its row key is 0. It is tied to the DDT header and its original
                        ' holder.
                        Dim TestataDDT = FunzioniDDTVendita.RecuperaTestataDDTVendita(cn, Trans, TestataRiferimento)
                        ' The header key is appended to the message code, so the log shows which
                        ' header was missing.
                        If TestataDDT.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataDDTVendita_" & TestataRiferimento)

                        Dim DataEtichetta As String = DateTime.ParseExact(TestataDDT.DataDDT, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                        If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, "", 0, "", 0D, PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita, 0, TestataDDT.Chiave, TestataDDT.IntestatarioOriginale, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                    End If

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaPackingList

                    ' Packing list lookups go through an instance built from Login, unlike the
                    ' other source types.
                    Dim PackingList As New PWKernel.FunzioniPackingList(Login)

                    Dim RigaPackingList = PackingList.RecuperaRigaPackingList(cn, Trans, RigaRiferimento)
                    If RigaPackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaPackingList")

                    ' The label date and party come from the packing list header, so the header is
                    ' loaded through the row's ChiavePackingList.
                    Dim TestataPackingList = PackingList.RecuperaPackingList(cn, Trans, RigaPackingList.ChiavePackingList)
                    If TestataPackingList.Chiave <= 0 Then Throw New Exception("er_RecuperaPackingList")

                    Dim DataEtichetta As String = DateTime.ParseExact(TestataPackingList.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' The unit of measure is passed empty and the lot as 0. The quantity is the
                    ' amount associated with the row, not a pick total.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaPackingList.CodiceProdotto, 0, "", RigaPackingList.QuantitaAssociata, PWKernel.FunzioniEtichette.TipoRiferimento.RigaPackingList, RigaPackingList.Chiave, RigaPackingList.ChiavePackingList, TestataPackingList.Intestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita

                    Dim RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(cn, Trans, RigaRiferimento, False, 0)
                    If RigaFattura.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")

                    Dim DataEtichetta As String = DateTime.ParseExact(RigaFattura.DataFattura, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' Invoice picks use the invoice destination kind and are then grouped per lot
                    ' exactly as for DDT rows.
                    Dim PrelieviFattura = FunzioniControlloQualita.RecuperaPrelievi(cn, Trans, PWKernel.FunzioniControlloQualita.TipoDestinazionePrelievo.ClienteFattura, RigaFattura.Chiave, RigaFattura.Magazzino, 0)
                    If Not PrelieviFattura Is Nothing Then
                        If PrelieviFattura.Count > 0 Then
                            Dim Lotti As New Hashtable
                            For Each Prelievo As PWKernel.FunzioniControlloQualita.Prelievo In PrelieviFattura
                                If Lotti.ContainsKey(Prelievo.ChiaveTestataLotto) Then
                                    Lotti(Prelievo.ChiaveTestataLotto) += Prelievo.Quantita
                                Else
                                    Lotti.Add(Prelievo.ChiaveTestataLotto, Prelievo.Quantita)
                                End If
                            Next
                            For Each CoppiaChiaveQuantita In Lotti
                                ' Each lot label carries the invoice row key, the invoice header
                                ' key and the invoice holder.
                                If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaFattura.Prodotto, CoppiaChiaveQuantita.key, RigaFattura.UnitaMisura, CoppiaChiaveQuantita.value, PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                            Next
                        Else
                            If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaFattura.Prodotto, 0, RigaFattura.UnitaMisura, RigaFattura.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                        End If
                    Else
                        If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaFattura.Prodotto, 0, RigaFattura.UnitaMisura, RigaFattura.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita, RigaFattura.Chiave, RigaFattura.ChiaveFattura, RigaFattura.CodiceIntestatario, DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")
                    End If


                Case PWKernel.FunzioniEtichette.TipoRiferimento.VersamentoProduzione

                    ' The quantity comes from the deposit, while product, unit, date and lot are
                    ' taken from the production order row it points to.
                    Dim Versamento = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(cn, Trans, RigaRiferimento)
                    If Versamento.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione")

                    Dim OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cn, Trans, Versamento.ChiaveOrdine, False, 0)
                    If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")

                    Dim DataEtichetta As String = DateTime.ParseExact(OrdineProduzione.DataOrdine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' The lot is found by treating the order number as the external lot code for
                    ' the ordered product. If no lot is found, the whole operation aborts.
                    Dim TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(cn, Trans, OrdineProduzione.CodiceProdotto, 0, OrdineProduzione.NumeroOrdine, "")
                    If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoAAA")

                    ' Production labels have no party, so an empty string is passed.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, OrdineProduzione.CodiceProdotto, TestataLotto.Chiave, OrdineProduzione.UnitaMisura, Versamento.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.VersamentoProduzione, Versamento.Chiave, OrdineProduzione.Chiave, "", DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaInventario

                    ' The inventory row key is passed as text, not as an integer.
                    Dim RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(cn, Trans, CStr(RigaRiferimento))
                    If RigaInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaInventario")

                    Dim DataEtichetta As String = ""
                    ' The lot date is optional here. It is parsed only when Utility.IsDate accepts
                    ' DataLotto; otherwise the label date stays empty instead of the operation
                    ' failing.
                    If Utility.IsDate(RigaInventario.DataLotto) Then DataEtichetta = DateTime.ParseExact(RigaInventario.DataLotto, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    ' The unit of measure is read from an_prod by product code. This helper
                    ' receives the connection string rather than cn and Trans.
                    Dim UnitaMisura As String = Utility.GetCodeValue(Login.DBAziendaString, "an_prod", RigaInventario.CodiceProdotto, "CODICE", "UM", True, Nothing, "")

                    ' The label reuses the lot already linked to the inventory row and passes 0 as
                    ' the header key.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, RigaInventario.CodiceProdotto, RigaInventario.ChiaveTestataLottoEsistente, UnitaMisura, RigaInventario.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.RigaInventario, RigaInventario.Chiave, 0, "", DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

                Case PWKernel.FunzioniEtichette.TipoRiferimento.MovimentoMagazzino

                    ' A warehouse movement yields one label from its own product, lot, unit and
                    ' quantity, with no header key and no party.
                    Dim Movimento = FunzioniMagazzino.RecuperaMovimentoMagazzino(cn, Trans, RigaRiferimento)
                    If Movimento.Chiave <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")

                    Dim DataEtichetta As String = DateTime.ParseExact(Movimento.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo).ToString("MM/yyyy")

                    If FunzioniEtichette.InserisciEtichetta_InSospeso(cn, Trans, TipoEtichetta, Movimento.Prodotto, Movimento.ChiaveTestataLotto, Movimento.UnitaMisura, Movimento.Quantita, PWKernel.FunzioniEtichette.TipoRiferimento.MovimentoMagazzino, Movimento.Chiave, 0, "", DataEtichetta) <= 0 Then Throw New Exception("er_InserisciEtichetta_InSospeso")

            End Select

            ' Commit runs only after every insert for the chosen case has succeeded.
            Trans.Commit()
            cn.Close()

        Catch ex As Exception

            ' Logging comes before the rollback, so the error is recorded even if the rollback
            ' itself throws.
            Utility.LogRecord(ex, Login.Utente)

            ' Trans is still Nothing when the failure happened before the transaction began, for
            ' example when opening the connection failed.
            If Not Trans Is Nothing Then
                Trans.Rollback()
            End If

            ' The user sees this one fixed message code whatever the cause; the specific code
            ' thrown above only reaches the log.
            GeneraWindowInformazioni("er_InserisciEtichetta")

        Finally

            ' After a successful commit the connection is already closed, so this mainly closes it
            ' after an exception.
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If

        End Try

    End Sub


End Class
