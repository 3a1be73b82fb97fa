' Creates pending label records and prints labels. NuovaRigaInSospeso reads a quantity, a label
' type, an optional lot and a reference key from the request. It loads the referenced source row
' chosen by tiporigariferimento and inserts one pending label linked to that row. StampaTutto
' marks as printed every label of the current type for a reference, while StampaSelezionate does
' the same for a comma-separated key list from the request. Both then generate the label files and
' add a script that opens them through fileviewer.aspx. Each method uses its own ODBC connection
' and transaction, commits after its last step, and on an exception inside the Try logs it and
' rolls back instead of rethrowing.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web.UI
Imports PWKernel
Imports TelnoVan

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

    Public Sub NuovaRigaInSospeso()
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            Dim Quantita As Double
            ' A blank quantity returns before any connection is opened. A comma is turned into a
            ' dot before parsing, so "12,5" is read as 12.5.
            If (Request("quantita") & "").Trim <> "" Then
                Quantita = Double.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            Else
                Exit Sub
            End If

            ' The same tabattuale text is both the label type and the code looked up in
            ' an_etichette. A blank or non-numeric value makes Int32.Parse throw, which is logged
            ' with no rollback because no transaction exists yet.
            Dim TipoEtichetta As PWKernel.FunzioniEtichette.TipoEtichetta = Int32.Parse((Request("tabattuale") & "").Trim)

            ' When the label type's SOGGETTOALOTTO flag is true, a missing lot ends the method
            ' silently without an insert. The request's lot is actually used only by cases 2, 3
            ' and 5; the other cases take the lot from the source row.
            If CBool(Utility.GetCodeValue(Login.DBAziendaString, "an_etichette", Int32.Parse((Request("tabattuale") & "").Trim), "CODICE", "SOGGETTOALOTTO", True)) Then
                If (Request("lotto") & "").Trim = "" Then Exit Sub
            End If

            ' The connection is opened only after the request checks above, so an early exit
            ' leaves nothing to close except in Finally.
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction

            ' An absent rigariferimento stays 0. A non-numeric value makes CInt throw, which rolls
            ' the transaction back.
            Dim ChiaveRigaRiferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then
                ChiaveRigaRiferimento = CInt(Request("rigariferimento"))
            End If

            Dim ChiaveTestataRiferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then
                ChiaveTestataRiferimento = CInt(Request("testatariferimento"))
            End If

            ' The request text is compared with integer cases through VB conversion, so "3"
            ' matches Case 3. A code with no matching case falls through, and the transaction
            ' commits with nothing inserted.
            Select Case Request("tiporigariferimento")

                Case 1 'DDT Fornitore

                    ' Every branch follows the same steps: load the source row, throw a coded
                    ' exception if its key is not positive, derive the month from its yyyyMMdd
                    ' date, and insert the label.
                    Dim Riga As PWKernel.FunzioniDDTFornitore.RigaDDT = FunzioniDDTFornitore.RecuperaRigaDDTFornitore(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTFornitore")
                    ' The numeric date is turned into text and read as yyyyMMdd, keeping only
                    ' month and year as MM/yyyy. A value that is not eight valid digits throws,
                    ' and the transaction rolls back.
                    Dim AnnoMese As String = Date.ParseExact(CStr(Riga.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' The insert returns the new label's key, and any value of 0 or less counts as
                    ' failure. The lot comes from the supplier DDT row itself, and the supplier
                    ' code is passed as the counterparty.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, Riga.Prodotto, Riga.ChiaveTestataLotto, Riga.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTFornitore, Riga.Chiave, Riga.ChiaveDDT, Riga.Fornitore, AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case 2 'Allestimento Vendita

                    Dim Riga As PWKernel.FunzioniAllestimentiVendita.RigaAllestimento = FunzioniAllestimentiVendita.RecuperaRigaAllestimentoVendita(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaAllestimentoVendita")
                    Dim AnnoMese As String = Date.ParseExact(CStr(Riga.DataAllestimento), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' Sales set-up rows carry no lot header, so the lot is the request's value. It
                    ' falls back to 0 when blank, and CInt throws on non-numeric text.
                    Dim ChiaveLotto As Integer = 0 'Qua non ho una testata lotto
                    If (Request("lotto") & "").Trim <> "" Then
                        ChiaveLotto = CInt(Request("lotto"))
                    End If
                    ' The set-up element code is passed in the counterparty position, with the
                    ' set-up key as the header reference.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, Riga.Prodotto, ChiaveLotto, Riga.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita, Riga.Chiave, Riga.ChiaveAllestimento, Riga.CodiceElemento, AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case 3 'DDT Vendita

                    Dim Riga As PWKernel.FunzioniDDTVendita.RigaDDT = FunzioniDDTVendita.RecuperaRigaDDTVendita(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaDDTVendita")
                    Dim AnnoMese As String = Date.ParseExact(CStr(Riga.DataDDT), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim ChiaveLotto As Integer = 0 'Qua non ho una testata lotto
                    If (Request("lotto") & "").Trim <> "" Then
                        ChiaveLotto = CInt(Request("lotto"))
                    End If
                    ' The DDT header key is narrowed with CInt before being passed. The customer
                    ' code is the counterparty.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, Riga.Prodotto, ChiaveLotto, Riga.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita, Riga.Chiave, CInt(Riga.ChiaveDDT), Riga.CodiceIntestatario, AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                ' A quote has no label to create. This case inserts nothing, but the empty
                ' transaction still commits.
                Case 4  'Preventivo --> N/A
                Case 5 'Fattura Vendita

                    Dim Riga As PWKernel.FunzioniFattureVendita.RigaFattura = FunzioniFattureVendita.RecuperaRigaFatturaVendita(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    If Riga.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaFatturaVendita")
                    Dim AnnoMese As String = Date.ParseExact(CStr(Riga.DataFattura), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    Dim ChiaveLotto As Integer = 0 'Qua non ho una testata lotto
                    If (Request("lotto") & "").Trim <> "" Then
                        ChiaveLotto = CInt(Request("lotto"))
                    End If
                    ' Same pattern as the sales DDT branch, with the invoice header key and the
                    ' invoice's customer code.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, Riga.Prodotto, ChiaveLotto, Riga.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita, Riga.Chiave, CInt(Riga.ChiaveFattura), Riga.CodiceIntestatario, AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case 6 'Versamento Produzione
                    ' The reference key here identifies a production deposit. Its order key then
                    ' loads the production order, which supplies product, unit and date.
                    Dim Versamento As PWKernel.FunzioniOrdiniProduzione.VersamentoProduzione = FunzioniOrdiniProduzione.RecuperaVersamentoProduzione(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    If Versamento.Chiave <= 0 Then Throw New Exception("er_RecuperaVersamentoProduzione")
                    Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBAzienda, Transazione, Versamento.ChiaveOrdine)
                    If OrdineProduzione.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaOrdineProduzione")
                    Dim AnnoMese As String = Date.ParseExact(CStr(OrdineProduzione.DataOrdine), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    ' The lot header is found from the order's product and order number with lot
                    ' type Nessuno. A missing header aborts the insert.
                    Dim TestataLotto As PWKernel.FunzioniControlloQualita.TestataLotto = FunzioniControlloQualita.RecuperaTestataLottoDaLottoEsterno(DBAzienda, Transazione, OrdineProduzione.CodiceProdotto, PWKernel.FunzioniControlloQualita.TipoLotto.Nessuno, OrdineProduzione.NumeroOrdine)
                    If TestataLotto.Chiave <= 0 Then Throw New Exception("er_RecuperaTestataLottoAAA")
                    ' The deposit key is the row reference and the order key is the header
                    ' reference. The counterparty is left empty.
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, OrdineProduzione.CodiceProdotto, TestataLotto.Chiave, OrdineProduzione.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.OrdineProduzione, Versamento.Chiave, OrdineProduzione.Chiave, "", AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case 7 'Inserimento manuale

                    ' The inventory lookup takes the key as a string. The lot date is optional, so
                    ' AnnoMese stays empty when DataLotto is not a valid date.
                    Dim RigaInventario As PWKernel.FunzioniMagazzino.RigaInventario = FunzioniMagazzino.RecuperaRigaInventario(DBAzienda, Transazione, CStr(ChiaveRigaRiferimento))
                    If RigaInventario.Chiave <= 0 Then Throw New Exception("er_RecuperaRigaInventario")
                    Dim AnnoMese As String = ""
                    If Utility.IsDate(CStr(RigaInventario.DataLotto)) Then
                        AnnoMese = Date.ParseExact(CStr(RigaInventario.DataLotto), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    End If
                    ' The unit of measure comes from the product table, not the inventory row.
                    ' GetCodeValue receives the connection string rather than the open
                    ' transaction.
                    Dim UnitaMisura As String = CStr(Utility.GetCodeValue(Login.DBAziendaString, "an_prod", RigaInventario.CodiceProdotto, "CODICE", "UM", True))
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, RigaInventario.CodiceProdotto, RigaInventario.ChiaveTestataLottoEsistente, UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.RigaInventario, RigaInventario.Chiave, 0, "", AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

                Case 8 'Inserimento da movimenti - pagina eventi
                    Dim RigaMovimentoMagazzino As PWKernel.FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(DBAzienda, Transazione, ChiaveRigaRiferimento)
                    ' Unlike the other branches, the check here is on ChiaveLotto. A warehouse
                    ' movement without a lot is therefore rejected even if the movement itself was
                    ' found.
                    If RigaMovimentoMagazzino.ChiaveLotto <= 0 Then Throw New Exception("er_RecuperaMovimentoMagazzino")
                    Dim AnnoMese As String = Date.ParseExact(CStr(RigaMovimentoMagazzino.Data), "yyyyMMdd", New DateTimeFormatInfo).ToString("MM/yyyy")
                    If FunzioniEtichette.InserisciEtichetta_InSospeso(DBAzienda, Transazione, TipoEtichetta, RigaMovimentoMagazzino.Prodotto, RigaMovimentoMagazzino.ChiaveTestataLotto, RigaMovimentoMagazzino.UnitaMisura, CDec(Quantita), PWKernel.FunzioniEtichette.TipoRiferimento.MovimentoMagazzino, RigaMovimentoMagazzino.Chiave, 0, "", AnnoMese) <= 0 Then Throw New Exception("er_InserisciEtichetta")

            End Select

            ' Commit happens only after the selected branch finishes. The Finally block closes the
            ' connection only if this line was not reached.
            Transazione.Commit()
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Transazione is still Nothing when the failure came before BeginTransaction, as with
            ' a parse error, so there is nothing to roll back.
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    Public Sub StampaTutto()
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction

            Dim ElencoEtichette As ArrayList = Nothing

            Dim TipoRiferimento As PWKernel.FunzioniEtichette.TipoRiferimento

            ' Maps the numeric request code to the reference-type enum. An unmatched code leaves
            ' TipoRiferimento at the enum's default value.
            Select Case Request("tiporigariferimento")
                Case 1
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTFornitore
                Case 2
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaAllestimentoVendita
                Case 3
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita
                Case 4
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Preventivo
                Case 5
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita
                Case 6
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.OrdineProduzione
                Case 7
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.RigaInventario
                Case 8
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.MovimentoMagazzino
                Case 4
                    TipoRiferimento = PWKernel.FunzioniEtichette.TipoRiferimento.Preventivo


            End Select

            Dim TipoEtichetta As PWKernel.FunzioniEtichette.TipoEtichetta = Int32.Parse((Request("tabattuale") & "").Trim)
            Dim ChiaveRigaRiferimento As Integer = 0
            If (Request("rigariferimento") & "").Trim <> "" Then
                ChiaveRigaRiferimento = CInt(Request("rigariferimento"))
            End If

            Dim ChiaveTestataRiferimento As Integer = 0
            If (Request("testatariferimento") & "").Trim <> "" Then
                ChiaveTestataRiferimento = CInt(Request("testatariferimento"))
            End If

            ' Fetches all labels for the reference type, header key, row key and current label
            ' type. Absent keys are passed as 0.
            ElencoEtichette = FunzioniEtichette.RecuperaEtichette_DaRiferimento_ConTipoEtichetta(DBAzienda, Transazione, TipoRiferimento, ChiaveTestataRiferimento, ChiaveRigaRiferimento, TipoEtichetta)

            Dim ElencoChiaviEtichetta As String = ""
            ' Each label is marked printed inside the transaction. If one mark fails, the
            ' exception undoes the marks already made. The keys are collected as they go, so
            ' labels 12 and 15 give "12,15," and then "12,15" after the trim.
            For Each Etichetta As PWKernel.FunzioniEtichette.Etichetta In ElencoEtichette
                If Not (FunzioniEtichette.StampaEtichetta(DBAzienda, Transazione, Etichetta.Chiave)) Then Throw New Exception("er_StampaEtichetta")
                ElencoChiaviEtichetta &= CStr(Etichetta.Chiave) & ","
            Next
            If ElencoChiaviEtichetta.EndsWith(",") Then ElencoChiaviEtichetta = ElencoChiaviEtichetta.TrimEnd(","c)

            Dim GestioneEtichetta As New StampaEtichetta(Login, Language)
            Dim StampaEtichetta As New StampaEtichetta(Login, Language)
            ' GeneraEtichette receives the comma-separated keys and the physical Fonts folder
            ' path. It returns the generated file names, and a blank result counts as failure.
            Dim NomiFiles As String = StampaEtichetta.GeneraEtichette(ElencoChiaviEtichetta, Server.MapPath("Fonts"))
            If (NomiFiles & "").Trim = "" Then Throw New Exception("er_GeneraEtichette")

            Dim PopUp As New HtmlControls.HtmlGenericControl("SCRIPT")
            ' The returned file names are placed unchanged into the script's query string, with
            ' the pdf mime type for the viewer.
            PopUp.InnerHtml = "window.open('fileviewer.aspx?file=" & NomiFiles & "&mime=pdf');"
            Me.Controls.Add(PopUp)

            Transazione.Commit()
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

    Public Sub StampaSelezionate()
        Dim DBAzienda As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBAzienda.ConnectionString = Login.DBAziendaString
            DBAzienda.Open()
            Transazione = DBAzienda.BeginTransaction

            ' The etichette parameter is a comma-separated list of label keys, and it becomes ""
            ' when absent.
            Dim ElencoEtichette As String = Request("etichette") & ""

            For Each Chiave As String In ElencoEtichette.ToString.Split(","c)
                ' Empty entries are skipped, so "5,,9" marks labels 5 and 9. A non-numeric entry
                ' makes CInt throw and rolls back any earlier marks.
                If Chiave <> "" Then
                    If Not (FunzioniEtichette.StampaEtichetta(DBAzienda, Transazione, CInt(Chiave))) Then Throw New Exception("er_StampaEtichetta")
                End If
            Next

            Dim GestioneEtichetta As New StampaEtichetta(Login, Language)
            Dim StampaEtichetta As New StampaEtichetta(Login, Language)
            ' The raw request string, empty entries included, is what is passed to
            ' GeneraEtichette, not a cleaned key list.
            Dim NomiFiles As String = StampaEtichetta.GeneraEtichette(ElencoEtichette, Server.MapPath("Fonts"))
            If (NomiFiles & "").Trim = "" Then Throw New Exception("er_GeneraEtichette")

            Dim PopUp As New HtmlControls.HtmlGenericControl("SCRIPT")
            PopUp.InnerHtml = "window.open('fileviewer.aspx?file=" & NomiFiles & "&mime=pdf');"
            Me.Controls.Add(PopUp)

            Transazione.Commit()
            DBAzienda.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Transazione IsNot Nothing Then Transazione.Rollback()
        Finally
            If DBAzienda.State <> ConnectionState.Closed Then DBAzienda.Close()
        End Try
    End Sub

End Class
