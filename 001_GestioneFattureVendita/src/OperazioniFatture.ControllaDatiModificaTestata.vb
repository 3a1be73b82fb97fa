' Server-side checks and header widgets for the sales-invoice edit form of the OperazioniFatture
' user control. Each check method reads the posted Request fields and returns a message key: an
' empty string means the check passed, "at_" or "dm_" keys name the failed condition, and "er_"
' keys mean an exception was caught and logged. Each parameterless overload opens its own
' company-database connection, passes it on with no transaction, and closes it afterwards.
' ControllaDatiModificaTestata validates the header, ControllaScontoPagamentoDefault compares the
' payment discount with the holder's default, and ControllaDatiValoreRiga hands the per-row value
' checks to FunzioniFattureVendita. Labels come from the Language dictionary, falling back to the
' key itself when a translation is missing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Data.Odbc

Imports PWKernel
Imports PWReport
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports System.Globalization

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    Private FunzioniModalitaPagamento As FunzioniModalitaPagamento

    ''' <summary>
    ''' Builds one line of exemption text from five localized labels, each falling back to its bare
    ''' key, joined with the exemption's values. Start and end dates arrive as yyyyMMdd strings and
    ''' are printed as dd/MM/yyyy. The residual amount is plafond minus used value: a plafond of
    ''' 10000 with 2500 used prints 7500 in N2 format, whose separators follow the current culture.
    ''' Any failure, such as a date string that does not match yyyyMMdd, returns Nothing without
    ''' being logged.
    ''' </summary>
    Private Function GeneraTestoEsenzioneIVA(ByVal EsenzioneInCorso As FunzioniElementi.DichiarazioneEsenzione) As String
        Try
            Dim Testo As String = ""
            If Language.ContainsKey("esenzionenumero") Then
                Testo &= Language.Item("esenzionenumero")
            Else
                Testo &= "esenzionenumero"
            End If
            Testo &= " " & EsenzioneInCorso.NumeroEsenzione & " "
            If Language.ContainsKey("validadal") Then
                Testo &= Language.Item("validadal")
            Else
                Testo &= "validadal"
            End If
            Testo &= " " & System.DateTime.ParseExact(EsenzioneInCorso.DataInizio, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & " "
            If Language.ContainsKey("al") Then
                Testo &= Language.Item("al")
            Else
                Testo &= "al"
            End If
            Testo &= " " & System.DateTime.ParseExact(EsenzioneInCorso.DataFine, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy") & " - "
            If Language.ContainsKey("valplafond") Then
                Testo &= Language.Item("valplafond")
            Else
                Testo &= "valplafond"
            End If
            Testo &= " " & EsenzioneInCorso.ValorePlafond.ToString("N2") & " "
            If Language.ContainsKey("residuo") Then
                Testo &= Language.Item("residuo")
            Else
                Testo &= "residuo"
            End If
            Testo &= " " & (EsenzioneInCorso.ValorePlafond - EsenzioneInCorso.ValoreUtilizzato).ToString("N2") & " "
            Return Testo
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a two-cell header table to the window: a 60-pixel icon cell, then a title cell whose
    ''' text depends on the azione request field. Any action not listed, including a missing one,
    ''' gets the "modificafattura" title. Exceptions are logged, and the table is then not added.
    ''' </summary>
    Private Sub GeneraWindowDatiTestata_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        Try
            Dim PageTable As New Table
            PageTable.CssClass = "WhiteTable"
            PageTable.Width = Unit.Percentage(100)
            PageTable.CellPadding = 3
            PageTable.CellSpacing = 3

            Dim PageRow As New TableRow

            Dim PageCell As New TableCell
            PageCell.Width = Unit.Pixel(60)

            Dim IconDiv As New HtmlGenericControl("DIV")
            IconDiv.Attributes.Add("Class", "IconDiv FattureVendita")
            PageCell.Controls.Add(IconDiv)

            PageRow.Cells.Add(PageCell)

            PageCell = New TableCell
            ' The first four comparisons use the raw request value, while the acconto comparison
            ' trims it first.
            If Request("azione") = "trasformarighefatturaintransito" Then
                If Language.ContainsKey("spiegazionetrasformarighefatturaintransito") Then
                    PageCell.Text = Language.Item("spiegazionetrasformarighefatturaintransito")
                Else
                    PageCell.Text = "spiegazionetrasformarighefatturaintransito"
                End If
            ElseIf Request("azione") = "creafatturadaddt" Then
                If Language.ContainsKey("creafattura") Then
                    PageCell.Text = Language.Item("creafattura")
                Else
                    PageCell.Text = "creafattura"
                End If
            ElseIf Request("azione") = "fatturazionecentralizzata" Then
                If Language.ContainsKey("fatturazionecentralizzata") Then
                    PageCell.Text = Language.Item("fatturazionecentralizzata")
                Else
                    PageCell.Text = "fatturazionecentralizzata"
                End If
            ElseIf Request("azione") = "fatturazionedimassa" Then
                If Language.ContainsKey("fatturazionedimassa") Then
                    PageCell.Text = Language.Item("fatturazionedimassa")
                Else
                    PageCell.Text = "fatturazionedimassa"
                End If
            ElseIf (Request("azione") & "").Trim = "creafatturaaccontodaordinevendita" Then
                If Language.ContainsKey("creaaccontodaordine") Then
                    PageCell.Text = Language.Item("creaaccontodaordine")
                Else
                    PageCell.Text = "creaaccontodaordine"
                End If
            Else
                If Language.ContainsKey("modificafattura") Then
                    PageCell.Text = Language.Item("modificafattura")
                Else
                    PageCell.Text = "modificafattura"
                End If
            End If
            PageRow.Cells.Add(PageCell)

            PageTable.Rows.Add(PageRow)

            Window.Controls.Add(PageTable)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the posted header fields in a fixed order and returns the key of the first failed
    ''' rule, or an empty string when all pass. Malformed numbers or booleans make Integer.Parse or
    ''' Boolean.Parse throw. That exception, like any lookup that throws, is logged and turns into
    ''' "er_ControllaDatiModificaTestata". Dates travel as yyyyMMdd numbers, so comparing them as
    ''' integers or strings follows calendar order.
    ''' </summary>
    Private Function ControllaDatiModificaTestata(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction) As String
        Try
            Dim dichCausale As FunzioniAnagrafiche.CausaleVendita = Nothing
            Dim ChiaveMod As Integer = 0
            ' An empty chiavefattura leaves the key at 0; it is then passed to the uniqueness
            ' check and the header lookup.
            If (Request("chiavefattura") & "").Trim <> "" Then
                ChiaveMod = Integer.Parse(Request("chiavefattura"))
            End If

            If Not Utility.IsDate(Request("datafattura") & "") Then
                Return "at_datafattura"
            End If

            Dim prefattura As Boolean = False
            If (Request("prefattura") & "").Trim <> "" Then
                prefattura = Boolean.Parse(Request("prefattura"))
            End If

            Dim intesta As FunzioniElementi.AnagraficaElementi = Nothing
            Dim CodCauSel As String = ""
            ' The block runs for every action except fatturazionedimassa, and except
            ' fatturazionecentralizzata confirmed with tipoconferma "multipla". Centralized single
            ' confirmation still gets the currency checks below, but skips the number, payment and
            ' causal checks.
            If (Request("azione") & "").Trim <> "fatturazionedimassa" AndAlso ((Request("azione") & "").Trim <> "fatturazionecentralizzata" OrElse (Request("tipoconferma") & "").Trim <> "multipla") Then
                CodCauSel = ""
                If (Request("azione") & "").Trim <> "fatturazionecentralizzata" Then
                    If (Request("numerofattura") & "").Trim = "" Then
                        Return "at_numerofattura"
                    End If

                    If (Request("modalitapagamento") & "").Trim = "" Then
                        Return "at_modalitapagamento"
                    End If

                    If (Request("causale") & "").Trim <> "" Then
                        CodCauSel = Request("causale")
                    Else
                        Return "at_vuotocausale"
                    End If
                End If

                If (Request("valuta") & "").Trim = "" Then
                    Return "at_vuotovaluta"
                End If
                ' A foreign currency needs an exchange rate valid on the invoice date.
                ' CambioValuta starts from 1 and leaves 0 when no rate is found, which is reported
                ' as at_cambiovaluta.
                If Login.ValutaAzienda <> (Request("valuta") & "") Then
                    Dim CambiovalutaDef As Decimal = 1
                    Utility.CambioValuta(DBData, DBDataTran, Login.ValutaAzienda, Request("valuta"), CInt(Request("datafattura")), 1, CambiovalutaDef)
                    If CambiovalutaDef = 0 Then
                        Return "at_cambiovaluta"
                    End If
                End If

                If (Request("azione") & "").Trim <> "fatturazionecentralizzata" Then
                    Dim CausaleVen As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, CodCauSel)
                    If (CausaleVen.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita")
                    End If

                    ' The posted number must be unique among sales invoices, with ChiaveMod given
                    ' to the check as the invoice being edited.
                    If Not FunzioniFattureVendita.ControllaNumeroFatturaVenditaUnivoco(DBData, DBDataTran, Request("numerofattura"), ChiaveMod) Then
                        Return "at_numerofatturanonunivoco"
                    End If
                    ' Every action except modificatestata always checks that the number matches
                    ' the date and causal. For modificatestata the stored header is reloaded, and
                    ' the check runs only if the number or the date has changed, so an unchanged
                    ' invoice is not rejected again.
                    Dim controllo As Boolean = True
                    If Request("azione") = "modificatestata" Then
                        controllo = False
                        Dim TestFatt As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, ChiaveMod)
                        If TestFatt.Chiave <= 0 Then
                            Throw New Exception("er_RecuperaTestataFatturaVendita_" & ChiaveMod)
                        End If

                        If TestFatt.NumeroFattura <> Request("numerofattura") OrElse TestFatt.DataFattura <> Request("datafattura") Then
                            controllo = True
                        End If
                    End If
                    If controllo AndAlso Not FunzioniFattureVendita.ControllaNumeroFatturaVenditaCorrettoConData(DBData, DBDataTran, Request("numerofattura"), Request("datafattura"), CausaleVen.Codice, prefattura) Then
                        Return "at_numerofatturanoncorretto"
                    End If
                End If
            End If

            ' A decorrenza date that is empty or not positive is ignored. Otherwise it must be a
            ' valid date and must not fall before the invoice date, compared as yyyyMMdd integers.
            If (Request("datadecorrenza") & "").Trim <> "" Then
                If Integer.Parse((Request("datadecorrenza") & "").Trim) > 0 Then
                    If Not Utility.IsDate(Request("datadecorrenza") & "") Then
                        Return "at_datadecorrenza"
                    End If

                    If Integer.Parse((Request("datadecorrenza") & "").Trim) < Integer.Parse((Request("datafattura") & "").Trim) Then
                        Return "at_datadecmindatafat"
                    End If
                End If
            End If

            ' The DDT reference date follows the same rule: empty or not positive is accepted, and
            ' any other value must be a valid date.
            If (Request("dataddtriferimento") & "").Trim <> "" Then
                If Integer.Parse((Request("dataddtriferimento") & "").Trim) > 0 Then
                    If Not Utility.IsDate(Request("dataddtriferimento") & "") Then
                        Return "at_dataddtriferimento"
                    End If
                End If
            End If

            ' For invoices built from DDTs, from allestimento or from in-transit rows with a
            ' causal, the holder and its nation are loaded. An EU holder on any causal type except
            ' NotaCreditoSenzaFattura must have a fiscal code or a VAT number, or
            ' at_pivacodfiscnecessari is returned. A missing causal, holder or nation throws, and
            ' the throw is logged.
            If (Request("azione") & "").Trim = "creafatturadaddt" OrElse
                    (Request("azione") & "").Trim = "creafatturadaallestimento" OrElse
                    (Request("azione") & "").Trim = "trasformarighefatturaintransito" Then

                CodCauSel = ""
                If (Request("causale") & "").Trim <> "" Then
                    CodCauSel = Request("causale")
                    dichCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, CodCauSel)
                    If (dichCausale.Codice & "").Trim = "" Then
                        Throw New Exception("er_RecuperaCausaleVendita_" & CodCauSel)
                    End If
                    If (intesta.Codice & "").Trim = "" Then
                        intesta = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBDataTran, (Request("intestatario") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, False, False, False, False)
                    End If
                    If intesta.Codice = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & (Request("intestatario") & "").Trim)
                    End If
                    Dim nazFornitore As FunzioniAnagrafiche.Nazione = FunzioniAnagrafiche.RecuperaNazione(DBData, DBDataTran, intesta.Nazione)
                    If nazFornitore.Codice <= 0 Then
                        Throw New Exception("er_RecuperaNazione_" & intesta.Nazione)
                    End If
                    If dichCausale.TipoCausale <> FunzioniAnagrafiche.TipoCausaleVendita.NotaCreditoSenzaFattura AndAlso
                                nazFornitore.UE Then
                        If intesta.CodiceFiscale = "" AndAlso intesta.PartitaIVA = "" Then
                            Return "at_pivacodfiscnecessari"
                        End If
                    End If
                End If
            End If

            ' With the NONFILTRAREPERCAUSALEVENDITA parameter set to true, all not-fully-fulfilled
            ' rows of the chosen DDT must share one causal type. The first row's type becomes the
            ' reference. With row types A, A, B, the third row returns at_causalinoncumulabili.
            If (Request("azione") & "").Trim = "creafatturadaddt" Then
                If ListaParametri.ContainsKey("NONFILTRAREPERCAUSALEVENDITA") AndAlso Boolean.Parse(ListaParametri.Item("NONFILTRAREPERCAUSALEVENDITA")) Then
                    Dim attDarendere As ArrayList = FunzioniDDTVendita.RecuperaRigheDDTVenditaNonEvaseCompletamenteDaKDDt(DBData, DBDataTran, CInt((Request("chiaveddt") & "").Trim), True, FunzioniCommenti.ModalitaRestituzioneNota.Nessuna, "", 0, 0, 0, "")
                    If attDarendere IsNot Nothing AndAlso attDarendere IsNot System.DBNull.Value AndAlso attDarendere.Count > 0 Then
                        Dim TipCausale As String = ""
                        For Each rigaddt As FunzioniDDTVendita.RigaDDT In attDarendere
                            Dim dichCausDDT As FunzioniAnagrafiche.CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, rigaddt.CausaleVendita)
                            If (dichCausDDT.Codice & "").Trim = "" Then
                                Throw New Exception("er_RecuperaCausaleVendita_" & rigaddt.CausaleVendita)
                            End If

                            Dim tipo As String = dichCausDDT.TipoCausale

                            If (TipCausale & "").Trim = "" Then
                                TipCausale = tipo
                            End If
                            If TipCausale <> tipo Then
                                Return "at_causalinoncumulabili"
                            End If
                        Next
                    End If
                End If
            End If

            ' A posted causal is reloaded here for every action, so the rules below also apply to
            ' actions that skipped the earlier causal checks.
            If (Request("causale") & "").Trim <> "" Then
                dichCausale = FunzioniAnagrafiche.RecuperaCausaleVendita(DBData, DBDataTran, (Request("causale") & "").Trim)
                If (dichCausale.Codice & "").Trim = "" Then
                    Throw New Exception("er_RecuperaCausaleVendita_" & (Request("causale") & "").Trim)
                End If

                ' For the CorrispettiviConFattura type, every referenced invoice key in the
                ' comma-separated list must exist, and its date must not come after the invoice
                ' date. Blank entries such as those from "12,,15" are skipped.
                If ((dichCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.CorrispettiviConFattura OrElse dichCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.CorrispettiviSenzaFattura)) Then
                    If dichCausale.TipoCausale = FunzioniAnagrafiche.TipoCausaleVendita.CorrispettiviConFattura Then
                        Dim TestoRiferfatt As String = (Request("riferimentifatture") & "").Trim
                        For Each fatt As String In TestoRiferfatt.Split(",").Where(Function(S As String) Not String.IsNullOrWhiteSpace(S))
                            Dim TestFatt As FunzioniFattureVendita.TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(DBData, DBDataTran, fatt)
                            If TestFatt.Chiave <= 0 Then
                                Throw New Exception("er_RecuperaTestataFatturaVendita_" & fatt)
                            End If

                            If TestFatt.DataFattura > (Request("datafattura") & "") Then
                                Return "at_datafattrif"
                            End If
                        Next
                    End If
                    If (Request("dataddtriferimento") & "").Trim <> "" AndAlso Integer.Parse((Request("dataddtriferimento") & "").Trim) > 0 Then
                        If Not Utility.IsDate(Request("dataddtriferimento") & "") Then
                            Return "at_dataddtriferimento"
                        End If
                    End If
                End If

                ' When the causal's transmission document type appears in the FatturePA flow list,
                ' referenced invoices also require riffattele.
                Dim TipoDocTraDanoRiffat As String = FunzioniAnagrafiche.RecuperaListaCodTipoDocTrasmDaFlusso(DBData, FunzioniAnagrafiche.TipoFlussoTrasmissione.FatturePA)
                If ListaContieneCodice(TipoDocTraDanoRiffat, dichCausale.TipoDocTrasm) AndAlso (Request("riferimentifatture") & "").Trim <> "" Then
                    If (Request("riffattele") & "").Trim = "" Then
                        Return "at_riffattele"
                    End If
                End If
            End If

            ' Only header edits require a valid competence date.
            If (Request("azione") & "").Trim = "modificatestata" Then
                If Not Utility.IsDate(Request("datacompetenza") & "") Then
                    Return "at_datacompetenza"
                End If
            End If

            ' When the invoice is flagged for later issue, its issue date must be a valid date.
            ' Any ftdaemettere value other than True or False throws and is reported as an error.
            Dim emettere As Boolean = False
            If (Request("ftdaemettere") & "").Trim <> "" Then
                emettere = Boolean.Parse(Request("ftdaemettere"))
            End If
            If emettere Then
                If Not Utility.IsDate(Request("dtfattdaemettere") & "") Then
                    Return "at_dtfattdaemettere"
                End If
            End If

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection from Login.DBAziendaString, runs the header validation with no
    ''' transaction, and closes the connection in Finally whether or not the validation failed. A
    ''' failure to open returns the same key as a failure inside the validation.
    ''' </summary>
    Private Function ControllaDatiModificaTestata() As String
        Dim DBData As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaDatiModificaTestata(DBData, DBDataTran)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Uses the same action gating as the header validation, but only acts when the action is not
    ''' fatturazionecentralizzata. The holder's default payment mode, if it has financial attributes
    ''' and a payment code, is compared with the posted discount value and discount type. A mismatch
    ''' returns dm_scontopagamentodiverso, and a holder with no default mode passes. The lookups
    ''' here take only the connection, not the transaction.
    ''' </summary>
    Private Function ControllaScontoPagamentoDefault(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As OdbcTransaction) As String
        Try
            Dim intesta As FunzioniElementi.AnagraficaElementi = Nothing
            Dim CodCauSel As String = ""
            If (Request("azione") & "").Trim <> "fatturazionedimassa" AndAlso ((Request("azione") & "").Trim <> "fatturazionecentralizzata" OrElse (Request("tipoconferma") & "").Trim <> "multipla") Then

                If (Request("azione") & "").Trim <> "fatturazionecentralizzata" Then

                    intesta = FunzioniElementi.PrelevaAnagraficaElementi(DBData, (Request("intestatario") & "").Trim, FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)
                    If (intesta.Codice & "").Trim = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & (Request("intestatario") & "").Trim)
                    End If

                    Dim ModPaga As FunzioniModalitaPagamento.ModalitaPagamento = Nothing
                    If intesta.AttributiFinanziari.Codice > 0 AndAlso (intesta.AttributiFinanziari.ModalitaPagamento & "").Trim <> "" Then
                        ModPaga = FunzioniModalitaPagamento.RecuperaModalitaPagamento(DBData, (intesta.AttributiFinanziari.ModalitaPagamento & "").Trim, False)
                        If (ModPaga.Codice & "").Trim = "" Then
                            Throw New Exception("er_RecuperaModalitaPagamento_" & (intesta.AttributiFinanziari.ModalitaPagamento & "").Trim)
                        End If
                        ' An empty or non-numeric scontopagamento makes Decimal.Parse throw. That
                        ' error is logged and returns the header validation's error key, not a key
                        ' of its own.
                        If ModPaga.Sconto <> Decimal.Parse((Request("scontopagamento") & "").Trim) OrElse ModPaga.tipoSconto <> (Request("tiposcontopagamento") & "").Trim Then
                            Return "dm_scontopagamentodiverso"
                        End If
                    End If
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiModificaTestata"
        End Try
    End Function

    ''' <summary>
    ''' Opens a new connection, runs the payment-discount comparison with no transaction, and always
    ''' closes it. Only a failure to open returns er_ControllaScontoPagamentoDefault, because the
    ''' inner method catches its own errors.
    ''' </summary>
    Private Function ControllaScontoPagamentoDefault() As String
        Dim DBData As System.Data.Odbc.OdbcConnection = New System.Data.Odbc.OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            Dim DBDataTran As OdbcTransaction = Nothing
            Return ControllaScontoPagamentoDefault(DBData, DBDataTran)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaScontoPagamentoDefault"
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Hands the row value checks to ControllaBlocchi_ValoreRiga, with the action, causal and
    ''' holder. Each action supplies its source through a different parameter: a single document key
    ''' (DDT, reso, allestimento or invoice list), or DDT and order row-key lists. ProdErrore is
    ''' passed through by reference. Any action not listed returns an empty string without a check,
    ''' and exceptions return er_controlladativaloreriga.
    ''' </summary>
    Private Function ControllaDatiValoreRiga(ByRef ProdErrore As String) As String
        Try
            Dim Risultato As String = ""

            Select Case (Request("azione") & "").Trim()
                Case "creafatturadaddt"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), Request("chiaveddt"), "", "")
                Case "creanotaaccreditodaresocommerciale"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), Request("chiavereso"), "", "")
                Case "creafatturadaallestimento"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), Request("chiaveallestimento"), "", "")
                ' In-transit rows pass both DDT and order row keys, while plain row insertion
                ' passes only order row keys.
                Case "inseriscirigheintransito"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), "", (Request("chiavirigheddt") & "").Trim, (Request("chiavirigheordine") & "").Trim)
                Case "inseriscirighe"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), "", "", (Request("chiavirigheordine") & "").Trim)
                Case "aggiungirighedachiaveddt"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), Request("chiaveddt"), "", "")
                Case "confermaprefatture"
                    Risultato = FunzioniFattureVendita.ControllaBlocchi_ValoreRiga(ProdErrore, ListaParametri, (Request("azione") & "").Trim, (Request("causale") & "").Trim, (Request("intestatario") & "").Trim(), Request("listachiavifatt"), "", "")
            End Select

            Return Risultato
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladativaloreriga"
        End Try
    End Function

End Class
