' A user control for proforma invoice rows: it saves an edited row, checks the fields posted for a
' new row, and handles obsolete products. ModificaRigaProforma loads the row and its header,
' parses the posted amounts, and converts to sales units when that option is on. It saves in one
' ODBC transaction, then calls VaiSchedaFatturaProforma with an ok_ or er_ key. Both checks return
' a message key, or an empty string when the data passes. GeneraWindowProdottoObsoleto builds a
' window that posts the form again; the prodottoobsoleto field it sets lets the obsolescence check
' pass a product the user has accepted.
#Region " Imports "

Imports System.Data.Odbc
Imports System.Globalization
Imports System.Web
Imports TelnoVan
Imports PWKernel

#End Region

Partial Public Class OperazioniFattureProforma
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Passed to the PWWindow built by GeneraWindowProdottoObsoleto when an obsolete product has no
    ''' replacement.
    ''' </summary>
    Private ListaFunzioni As Dictionary(Of String, String)

#Region "Funzioni Pagina"

#Region "Scheda Fattura Proforma"

    ''' <summary>
    ''' Edits the row whose key is posted as "chiaveriga". The row, its header, any unit lookup and
    ''' the update all share one transaction. Any exception before the commit is logged and rolled
    ''' back, and the invoice page is reopened with er_modificariga.
    ''' </summary>
    Private Sub ModificaRigaProforma()
        Dim wOdbcConnection As New OdbcConnection
        Dim wOdbcTransaction As OdbcTransaction = Nothing

        Try
            wOdbcConnection.ConnectionString = Login.DBAziendaString

            wOdbcConnection.Open()
            ' The transaction is begun before the first read, so a failed unit lookup or a failed
            ' update commits nothing.
            wOdbcTransaction = wOdbcConnection.BeginTransaction

            Dim rigaproforma As New PWKernel.FunzioniFattureProforma.RigaFatturaProforma
            ' The empty New instance is replaced by the object this call returns.
            rigaproforma = FunzioniFattureProforma.RecuperaRigaFatturaProforma(wOdbcConnection, wOdbcTransaction, Request("chiaveriga"), True)

            Dim testataproforma As New PWKernel.FunzioniFattureProforma.TestataFatturaProforma
            ' The header is read by the row's ChiaveFattura only to supply ScontoPagamento to the
            ' update.
            testataproforma = FunzioniFattureProforma.RecuperaTestataFatturaProforma(wOdbcConnection, wOdbcTransaction, rigaproforma.ChiaveFattura)

            Dim Quantita As Decimal = 0
            If If(Request("quantita"), "").Trim <> "" Then
                ' Commas become dots before parsing with FormatoDecimali, as on insert. An empty
                ' field leaves the value at 0. Text that still fails to parse throws and rolls
                ' back the save.
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim Prezzo As Decimal = 0
            If If(Request("prezzo"), "").Trim <> "" Then
                Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto1 As Decimal = 0
            If If(Request("sconto1"), "").Trim <> "" Then
                Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto2 As Decimal = 0
            If If(Request("sconto2"), "").Trim <> "" Then
                Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto3 As Decimal = 0
            If If(Request("sconto3"), "").Trim <> "" Then
                Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto4 As Decimal = 0
            If If(Request("sconto4"), "").Trim <> "" Then
                Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto5 As Decimal = 0
            If If(Request("sconto5"), "").Trim <> "" Then
                Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto6 As Decimal = 0
            If If(Request("sconto6"), "").Trim <> "" Then
                Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto7 As Decimal = 0
            If If(Request("sconto7"), "").Trim <> "" Then
                Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto8 As Decimal = 0
            If If(Request("sconto8"), "").Trim <> "" Then
                Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            End If

            Dim Sconto9 As Decimal = 0
            If If(Request("sconto9"), "").Trim <> "" Then
                Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            End If

            ' ScontoNC follows the same parse rule and is passed after the nine numbered
            ' discounts.
            Dim ScontoNC As Decimal = 0
            If If(Request("scontonc"), "").Trim <> "" Then
                ScontoNC = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            End If

            '#Unit Of Measure
            Dim UMVendita As String = rigaproforma.UMVendita
            ' A blank field leaves QuantitaVendita at 0, which the conversion below treats as
            ' "derive it from Quantita".
            Dim QuantitaVendita As Decimal = 0
            If If(Request("quantitavendita"), "").Trim <> "" Then
                ' This value is parsed with the same dot replacement and FormatoDecimali
                ' used for the fields above.
                QuantitaVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)
            End If
            ' PrezzoVendita always holds the posted price and reaches the update unchanged, even
            ' when Prezzo is recalculated below.
            Dim PrezzoVendita As Decimal = Prezzo
            ' Conversion runs only when UTILIZZAUMVENDITA exists, is not blank, parses as True,
            ' and umvend is neither blank nor "0". Otherwise UMVendita keeps the row's stored unit
            ' and Prezzo stays the posted price. Boolean.Parse throws on text other than True or
            ' False, which ends in the Catch with er_modificariga.
            If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso _
                Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso _
                If(Request("umvend"), "").Trim <> "" AndAlso _
                If(Request("umvend"), "").Trim <> "0" Then

                ' The unit is looked up by the row's stored product and the posted umvend. A blank
                ' UM in the result means no match, and the throw rolls the edit back.
                Dim umprodotto As PWKernel.FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(wOdbcConnection, wOdbcTransaction, rigaproforma.Prodotto, CStr(Request("umvend")), False)
                If If(umprodotto.UM, "").Trim = "" Then
                    Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                Else
                    UMVendita = umprodotto.UM
                End If

                ' Example: Quantita 10 and a unit value of 12 give QuantitaVendita 120. The
                ' posted price is the sales-unit price the window shows (PrezzoVendita), as on
                ' insert: with 0.5, the base-unit Prezzo is 120 * 0.5 / 10 = 6. A posted
                ' positive QuantitaVendita is kept as typed.
                If QuantitaVendita <= 0 Then
                    QuantitaVendita = Quantita * umprodotto.Valore
                End If
                ' Without this guard, a zero quantity would divide by zero. In that case
                ' Prezzo keeps the posted price.
                If Quantita > 0 Then
                    Prezzo = (QuantitaVendita * PrezzoVendita) / Quantita
                End If
            End If

            Dim checkomaggio As Boolean = False
            ' Only the exact lowercase text "true" marks the row as a gift; "True" or "on" leave
            ' it False.
            If If(Request("checkomaggio"), "") = "true" Then
                checkomaggio = True
            End If
            Dim DataConsegna As Integer = 0
            If Utility.IsDate(If(Request("dataconsegna"), "")) = True Then
                DataConsegna = Request("dataconsegna")
            End If
            Dim Riferimenti As String = ""
            If If(Request("riferimenti"), "").Trim <> "" Then
                Riferimenti = Request("riferimenti")
            End If
            Dim DataRiferimenti As Integer = 0
            ' The posted text is converted implicitly to Integer. It stays 0 unless Utility.IsDate
            ' accepts it.
            If Utility.IsDate(If(Request("datariferimenti"), "")) = True Then
                DataRiferimenti = Request("datariferimenti")
            End If

            '#Parametri riga descrittiva e nota
            If rigaproforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrittiva OrElse _
                rigaproforma.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                ' Descriptive and note rows are forced to a quantity of 1, overriding the posted
                ' values. Because this runs after the unit conversion, a Prezzo already derived
                ' there is kept.
                Quantita = 1
                QuantitaVendita = 1
            End If
            '#Fine parametri riga descrittiva e nota

            '#Modifica riga
            Dim codiceprod As String = ""
            Dim descrizionerigafattura As String = ""
            ' Product and descriptive rows keep their stored description. Advance, note and
            ' variant-note rows take the description from the posted "prodotto" field, or blank.
            ' Any other row type sends an empty code and description.
            Select Case rigaproforma.TipoRiga
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaDescrittiva
                    codiceprod = rigaproforma.Prodotto
                    descrizionerigafattura = rigaproforma.DescrizioneProdotto
                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaAcconto, TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota, TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVarianteNota
                    codiceprod = rigaproforma.Prodotto
                    descrizionerigafattura = If(Request("prodotto"), "")
            End Select
            ' Currency and exchange rate come from the stored row, not from the request. A False
            ' result throws, so the catch rolls back.
            If FunzioniFattureProforma.ModificaRigaFatturaProforma(wOdbcConnection, wOdbcTransaction, _
                                                                Request("chiaveriga"), codiceprod, Quantita, Prezzo, _
                                                                Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, ScontoNC, _
                                                                If(Request("iva"), ""), Riferimenti, DataRiferimenti, checkomaggio, True, _
                                                                descrizionerigafattura, _
                                                                UMVendita, QuantitaVendita, PrezzoVendita, rigaproforma.Valuta, _
                                                                testataproforma.ScontoPagamento, rigaproforma.Cambio) = False Then

                Throw New Exception("er_ModificaRigaFatturaProforma")
            End If
            '#Fine modifica riga

            wOdbcTransaction.Commit()
            ' Closed before the redirect. Finally closes the connection again only when an earlier
            ' step left it open.
            wOdbcConnection.Close()

            'ricerco la pagina della fattura
            VaiSchedaFatturaProforma("ok_modificariga", "")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' The transaction is Nothing when Open or BeginTransaction failed, so there is nothing
            ' to roll back in that case.
            If wOdbcTransaction IsNot Nothing Then
                wOdbcTransaction.Rollback()
            End If
            VaiSchedaFatturaProforma("er_modificariga", "")
        Finally
            If wOdbcConnection.State <> ConnectionState.Closed Then
                wOdbcConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the key of the first failed check, in this order: product; quantity and delivery
    ''' date for Product and variant-note rows; reference date; price and VAT except on Note rows;
    ''' sales unit on Product rows when enabled. For example, a Product row with a blank quantity
    ''' returns at_vuotoquantita before the price is looked at.
    ''' </summary>
    Private Function ControllaDatiInserisciRigaProforma() As String
        'Controlla i dati inseriti nella creazione di una riga di fattura
        Dim Ris As String
        ' Holds the TryParse result only for the greater-than-zero test.
        Dim appo As Integer = 0

        Try
            ' An empty product rejects every row type.
            If If(Request("prodotto"), "") = "" Then
                Ris = "at_vuotoprodotto"
                Return Ris
            ElseIf (If(Request("tiporiga"), "") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto) OrElse (If(Request("tiporiga"), "") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.ProdottoVarianteNota) Then

                If If(Request("quantita"), "").Trim = "" Then
                    Ris = "at_vuotoquantita"
                    Return Ris
                ElseIf If(Request("dataconsegna"), "").Trim <> "" AndAlso
                       (Integer.TryParse(If(Request("dataconsegna"), "").Trim, appo) AndAlso appo > 0) AndAlso
                       Utility.IsDate(If(Request("dataconsegna"), "").Trim) = False Then

                    Ris = "at_dataconsegna"
                    Return Ris
                End If
            End If

            ' The same positive-integer rule applies to the reference date, for every row type.
            If If(Request("datariferimenti"), "").Trim <> "" AndAlso
                        (Integer.TryParse(If(Request("datariferimenti"), "").Trim, appo) AndAlso appo > 0) AndAlso
                        Utility.IsDate(If(Request("datariferimenti"), "").Trim) = False Then
                Ris = "at_datariferimenti"
                Return Ris
            Else

                ' Note rows need neither price nor VAT.
                If If(Request("tiporiga"), "") <> TelnoVan.TelnoVan.TipoRigaCicloAttivo.Nota Then
                    If If(Request("prezzo"), "").Trim = "" Then
                        Ris = "at_vuotoprezzo"
                        Return Ris
                    ElseIf If(Request("iva"), "").Trim = "" Then
                        Ris = "at_vuotoiva"
                        Return Ris
                    End If
                End If

                '#verifica campo unit of measure vendita
                If Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso CStr(Login.ParametriAziendali("UTILIZZAUMVENDITA") & "").Trim <> "" AndAlso _
                    Boolean.Parse(Login.ParametriAziendali("UTILIZZAUMVENDITA")) AndAlso _
                    If(Request("tiporiga"), "") = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto Then
                    ' "0" counts as missing, the same value ModificaRigaProforma ignores when it
                    ' converts units.
                    If If(Request("umvend"), "") = "" OrElse _
                        Request("umvend") = "0" Then
                        Ris = "at_umvendita"
                        Return Ris
                    End If
                End If

                Ris = ""
            End If

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any exception, such as Boolean.Parse on the company parameter, gives a non-empty key
            ' like the other failures.
            Ris = "er_ControllaDatiModificaRigaFattura"
        End Try

        Return Ris
    End Function

    ''' <summary>
    ''' Returns at_prodottoobsoleto when a Product row uses a product marked obsolete whose
    ''' obsolescence date has been reached. The check is skipped when prodotto equals
    ''' prodottoobsoleto, and that is how the window's resubmit lets an accepted product through.
    ''' Returns an empty string otherwise.
    ''' </summary>
    Private Function ControllaDatiObsolescenzaProdotto() As String

        Try
            'Controlla se i prodotto utilizzato è obsoleto
            Dim tiporiga As TelnoVan.TelnoVan.TipoRigaCicloAttivo = 1
            If If(Request("tiporiga"), "").Trim <> "" Then tiporiga = CInt(Request("tiporiga"))

            If If(Request("prodotto"), "").Trim <> "" AndAlso tiporiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.Prodotto AndAlso _
                If(Request("prodotto"), "").Trim <> If(Request("prodottoobsoleto"), "").Trim Then

                Dim prodottoscelto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(Request("prodotto"), False, False)
                If If(prodottoscelto.Codice, "").Trim = "" Then
                    ' The thrown text is only logged; the caller gets
                    ' er_ControllaDatiObsolescenzaProdotto.
                    Throw New Exception("er_PrelevaProdotto_" & Request("prodotto"))
                Else
                    If prodottoscelto.Obsoleto = True AndAlso _
                        CDbl(Date.Now.ToString("yyyMMdd")) >= prodottoscelto.DataObsolescenza Then

                        Return "at_prodottoobsoleto"
                    End If
                End If
            End If

            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiObsolescenzaProdotto"
        End Try
    End Function

    ''' <summary>
    ''' Uses its own connection without a transaction. If the posted product has a replacement valid
    ''' today, a question window lets the user switch to it or keep the original. With no
    ''' replacement, a PWWindow with at_prodottoobsoleto is added. Errors are only logged and no
    ''' window is added.
    ''' </summary>
    Private Sub GeneraWindowProdottoObsoleto()
        Dim wOdbcConnection As New OdbcConnection

        Try
            wOdbcConnection.ConnectionString = Login.DBAziendaString

            wOdbcConnection.Open()

            '#Gestione prodotto obsoleto
            Dim prodottosostitutivo As String = FunzioniProdotti.RecuperaProdottoSostitutivo(wOdbcConnection, Request("prodotto"), CInt(Date.Now.ToString("yyyyMMdd")))
            If If(prodottosostitutivo, "").Trim <> "" Then
                Dim prodsostitutivo As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(wOdbcConnection, prodottosostitutivo)
                If If(prodsostitutivo.Codice, "").Trim = "" Then
                    ' An unreadable replacement ends in the Catch, which only logs, so no window
                    ' is shown.
                    Throw New Exception("")
                Else
                    Dim ActionNo As String
                    Dim ActionYes As String

                    Dim windownoprodobsoleto As New WebWindow.QuestionWindow(Login, "windowprodobsoleto")
                    windownoprodobsoleto.Width = 500
                    windownoprodobsoleto.Height = 100
                    If Language.ContainsKey("prodottoobsoleto") Then
                        windownoprodobsoleto.Title = Language.Item("prodottoobsoleto")
                    Else
                        windownoprodobsoleto.Title = "prodottoobsoleto"
                    End If
                    If Language.ContainsKey("prodottosostitutivo") Then
                        ' The %PRODOTTO% placeholder becomes "code - description". Without a
                        ' translation, the key name and the product are shown.
                        windownoprodobsoleto.Message += Language("prodottosostitutivo").Replace("%PRODOTTO%", prodsostitutivo.Codice & " - " & prodsostitutivo.Descrizione)
                    Else
                        windownoprodobsoleto.Message += "prodottosostitutivo " & prodsostitutivo.Codice & " - " & prodsostitutivo.Descrizione
                    End If

                    '#Salva SI
                    ActionYes = ""
                    ' Every posted field is turned back into query text, each value passed through
                    ' Utility.ValidateString with the Url match type. Dropping prodotto and
                    ' prodottoobsoleto means the replacement is appended once and the obsolescence
                    ' check runs again for it.
                    For Each key As String In Request.Form.AllKeys
                        If If(key, "").Trim <> "prodotto" AndAlso
                            If(key, "").Trim <> "prodottoobsoleto" Then

                            ActionYes &= "&" & key & "=" & Utility.ValidateString(If(Request(key), ""), TelnoVan.TelnoVan.MatchType.Url)
                        End If
                    Next key
                    ' The whole action is encoded so it fits inside the single-quoted JavaScript
                    ' arguments. The target container comes from the posted container2 field.
                    windownoprodobsoleto.ActionOnYes = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(ActionYes & "&prodotto=" & prodottosostitutivo) & "','" & HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST','windowrigafatturaproforma');"

                    '#Salva NO
                    ActionNo = ""
                    For Each key As String In Request.Form.AllKeys
                        ' "prodotto" and "prodottoobsoleto" are left out here, because both are
                        ' appended again with the original code.
                        If If(key, "").Trim <> "prodotto" AndAlso
                            If(key, "").Trim <> "prodottoobsoleto" Then
                            ActionNo &= "&" & key & "=" & Utility.ValidateString(If(Request(key), ""), TelnoVan.TelnoVan.MatchType.Url)
                        End If
                    Next key
                    ' Choosing No sets prodottoobsoleto equal to prodotto, so
                    ' ControllaDatiObsolescenzaProdotto skips the check for that product on
                    ' resubmit.
                    windownoprodobsoleto.ActionOnNo = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(ActionNo & "&prodotto=" & Request("prodotto") & "&prodottoobsoleto=" & Request("prodotto")) & "','" & HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST','windowrigafatturaproforma');"

                    Me.Controls.Add(windownoprodobsoleto)
                End If

            Else
                Dim ActionYes As String

                '#Salva SI
                ActionYes = ""
                For Each key As String In Request.Form.AllKeys
                    If If(key, "").Trim <> "prodottoobsoleto" Then
                        ActionYes &= "&" & key & "=" & Utility.ValidateString(If(Request(key), ""), TelnoVan.TelnoVan.MatchType.Url)
                    End If
                Next key

                ' The confirm value appends prodottoobsoleto equal to the current product, with
                ' the same effect as choosing No in the replacement window.
                Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, "at_prodottoobsoleto", Request, ,
                                                       DeactivateWindowValue:="windowrigafatturaproforma", UrlConfermatoValue:=HttpUtility.JavaScriptStringEncode("&prodottoobsoleto=" & Request("prodotto"))))
            End If
            '#Fine gestione prodotto obsoleto

            wOdbcConnection.Close()

        Catch ex As Exception
            ' Nothing is shown to the user here; the failure is only logged.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If wOdbcConnection.State <> ConnectionState.Closed Then
                wOdbcConnection.Close()
            End If
        End Try
    End Sub

#End Region

#End Region

End Class
