' Builds the print window's table for a list of production orders and later checks the print
' request that the window posts back. GeneraWindowStampaTavole_Dati writes one row per order,
' print configuration and copy. Each input's id carries the order key, configuration key and copy
' counter. Its buttons repost the window with a JavaScript-built URL that reads every input at
' click time, sending the values back as stampa_, stampante_, qtaetich_ and numetichtostamp_
' request parameters. ControllaDatiStampaTavola reads the same parameter names and repeats the
' same configuration lookup, with the same findformato and findstampante filters, to make sure
' something printable was chosen.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.Odbc
Imports PWKernel.FunzioniGrafiche
Imports PWKernel.FunzioniOrdiniProduzione

Imports System
Imports System.Web
Imports System.Math
Imports System.IO
Imports System.Collections
Imports System.Web.HttpServerUtility

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Returns the table of print rows, or an empty styled table when the list is null or empty, or
    ''' Nothing after logging any exception. Url must be the start of a request string that sits
    ''' inside a single-quoted JavaScript literal. Every fragment appended to it closes the quote,
    ''' inserts a value read at click time and reopens the quote. List items are cast to
    ''' OrdineProduzione, so any other element type ends in the Catch.
    ''' </summary>
    Private Function GeneraWindowStampaTavole_Dati(ByRef DBdata As OdbcConnection, ByRef Url As String, ListaEleToPrint As System.Collections.ArrayList) As WebControls.Table
        Try
            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim Arraystampe As ArrayList = Nothing
            Dim HTMLButton As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim HTMLCheckbox As HtmlInputCheckBox = Nothing
            Dim PopUpStampante As PopUpRicerca.PopupRicerca = Nothing
            Dim Tabellina As Table

            Tabellina = New Table
            Tabellina.CssClass = "CoolGridSmall"
            Tabellina.ID = "TableEtich"
            Tabellina.Width = Unit.Percentage(100)
            Tabellina.CellSpacing = 0
            Tabellina.CellPadding = 0

            Dim TextQuantita As TextBox = Nothing
            Dim ListaRigheStampe As ArrayList = Nothing
            If Not ListaEleToPrint Is Nothing AndAlso Not ListaEleToPrint Is DBNull.Value AndAlso ListaEleToPrint.Count > 0 Then
                Dim UrlRet As String = ""
                ' Maps the key "orderKey_configKey-lastCounter" to that configuration's add
                ' button. This list and newUrl are not reset per order, so they gather every
                ' configuration across all orders.
                Dim SortListUrl As System.Collections.SortedList = New Collections.SortedList
                Dim newUrl As String = ""

                UrlRet = Url
                Dim creainfotavola As Boolean = False
                Dim creainfoprodotto As Boolean = False
                Dim creaosservazione As Boolean = False
                Dim creacheck As Boolean = False
                Dim Indexstampe As Integer = 0
                Dim oldcodart As String = ""
                Dim oldformato As String = ""
                Dim oldnumordine As String = ""
                ' A configuration shows one row unless a numetichtostamp parameter asks for more.
                Dim numerostampe As Integer = 1
                Dim Escaheader As Boolean = True

                For Each EleToPrint As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione In ListaEleToPrint
                    numerostampe = 1
                    ' Configurations are looked up per order by product code and user, narrowed by
                    ' the findformato and findstampante request filters. ControllaDatiStampaTavola
                    ' repeats this lookup, so both see the same configuration keys while those
                    ' filters are unchanged.
                    Arraystampe = FunzioniStampe.RecuperaConfigurazioni(DBdata, PWKernel.FunzioniStampe.Tipologia.TipoDocumento, "", EleToPrint.CodiceProdotto, 0, "", Login.Utente, Trim(Request("findformato")), Trim(Request("findstampante")))

                    ' The trackers restart for each order, so the first row of an order always
                    ' shows its number, product and format. Escaheader lets only that first row
                    ' get the drawing button.
                    Indexstampe = 0
                    oldcodart = ""
                    oldformato = ""
                    oldnumordine = ""
                    Escaheader = True

                    For Each ElementoStampa As PWKernel.FunzioniStampe.ConfigurazioneStampa In Arraystampe
                        ' A posted numetichtostamp value, written by the add buttons below, sets
                        ' how many rows this configuration gets. A non-numeric value makes
                        ' Integer.Parse throw, and the whole result becomes Nothing.
                        If Trim(Request("numetichtostamp_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave)) <> "" Then
                            numerostampe = Integer.Parse(Trim(Request("numetichtostamp_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave)))
                        End If
                        ' One row per copy. The counter goes into the ids of the printer picker
                        ' and the quantity box, so each copy keeps its own values across reposts.
                        For counter As Integer = 1 To numerostampe

                            creainfoprodotto = False
                            creainfotavola = False
                            creaosservazione = False
                            creacheck = False

                            ' creacheck marks the first row of each configuration. Only that row
                            ' gets the print checkbox, so one checkbox covers all copies of the
                            ' configuration.
                            If Indexstampe <> ElementoStampa.Chiave Then
                                creacheck = True
                                Indexstampe = ElementoStampa.Chiave
                            End If

                            If oldcodart <> EleToPrint.CodiceProdotto Then
                                creainfoprodotto = True
                                oldcodart = EleToPrint.CodiceProdotto
                            End If
                            ' The format cell is blank only while consecutive rows share a format.
                            ' For example, two copies of format A show A and then blank, and a
                            ' following configuration with format B shows B.
                            If oldformato <> ElementoStampa.Formato Then
                                creainfotavola = True
                                oldformato = ElementoStampa.Formato
                            End If
                            If oldnumordine <> EleToPrint.NumeroOrdine Then
                                creaosservazione = True
                                oldnumordine = EleToPrint.NumeroOrdine
                            End If

                            Riga = New TableRow
                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(15)
                            Cella.CssClass = "textTruncate"
                            If creaosservazione = True Then
                                Cella.Text = HttpUtility.HtmlEncode(EleToPrint.NumeroOrdine)
                            Else
                                Cella.Text = ""
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(20)
                            Cella.CssClass = "textTruncate"
                            If creainfoprodotto = True Then
                                Cella.Text = HttpUtility.HtmlEncode(EleToPrint.CodiceProdotto & " - " & EleToPrint.DescProd)
                            Else
                                Cella.Text = ""
                            End If
                            If creainfoprodotto = True Then
                                Cella.ToolTip = EleToPrint.CodiceProdotto & " - " & EleToPrint.DescProd
                            Else
                                Cella.ToolTip = ""
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(18)
                            Cella.CssClass = "textTruncate"
                            If creainfotavola = True Then
                                Cella.Text = HttpUtility.HtmlEncode(ElementoStampa.Formato)
                            Else
                                Cella.Text = ""
                            End If
                            If creainfotavola = True Then
                                Cella.ToolTip = ElementoStampa.Formato
                            Else
                                Cella.ToolTip = ""
                            End If
                            Riga.Cells.Add(Cella)


                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(20)
                            Cella.CssClass = "textTruncate"
                            ' The picker id embeds the order, configuration and counter, so every
                            ' copy has its own picker and hidden field.
                            PopUpStampante = New PopUpRicerca.PopupRicerca(Login, "RicercaStampante_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter, "an_stampanti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                            PopUpStampante.CodeField = "CHIAVE"
                            PopUpStampante.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione
                            PopUpStampante.Width = Unit.Percentage(80)

                            ' A posted printer wins over the configuration's default printer, so a
                            ' choice survives the repost caused by an add button.
                            If Trim(Request("stampante_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter)) <> "" Then
                                PopUpStampante.Value = Trim(Request("stampante_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter))
                            Else
                                PopUpStampante.Value = ElementoStampa.Stampante
                            End If
                            Cella.Controls.Add(PopUpStampante)
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.CssClass = "textTruncate"
                            If creacheck = True Then
                                Cella.HorizontalAlign = HorizontalAlign.Center
                                HTMLCheckbox = New HtmlInputCheckBox
                                HTMLCheckbox.ID = "CheckStampa_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave
                                ' The posted stampa value is the text of the checkbox's checked
                                ' state, converted to Boolean here. When nothing is posted, the
                                ' configuration starts selected.
                                If Trim(Request("stampa_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave)) <> "" Then
                                    HTMLCheckbox.Checked = Trim(Request("stampa_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave))
                                Else
                                    HTMLCheckbox.Checked = True
                                End If
                                ' Closes the JavaScript string, inserts the checkbox state read at
                                ' click time and reopens the string. With a ClientID of X, this
                                ' gives
                                ' &stampa_12_5='+encodeURIComponent(X_CheckStampa_12_5.checked) +'
                                ' for order 12 and configuration 5.
                                UrlRet = UrlRet & "&stampa_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "='+encodeURIComponent(" & Me.ClientID & "_CheckStampa_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & ".checked) +'"
                                Cella.Controls.Add(HTMLCheckbox)
                            Else
                                Cella.Text = " "
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(13)
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            TextQuantita = New TextBox
                            TextQuantita.Width = Unit.Percentage(50)
                            TextQuantita.ID = "TextQuantitaEtich_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter
                            TextQuantita.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                            TextQuantita.CssClass = "InputWhiteRight"

                            ' NumberStyles.None accepts only digits, so a sign, decimal point or
                            ' separator in the posted quantity throws and the result becomes
                            ' Nothing. With nothing posted, a single-copy row defaults to 1 and
                            ' rows of a multi-copy configuration start blank.
                            If Trim(Request("qtaetich_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter)) <> "" Then
                                TextQuantita.Text = Integer.Parse(Trim(Request("qtaetich_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter)), Globalization.NumberStyles.None)
                            Else
                                If numerostampe = 1 Then TextQuantita.Text = 1
                            End If

                            Cella.Controls.Add(TextQuantita)
                            Riga.Cells.Add(Cella)

                            ' Both fragments read the picker's hidden field and the quantity box
                            ' by element id when clicked. Every button built from UrlRet therefore
                            ' reposts the current printer and quantity of every row drawn so far.
                            UrlRet = UrlRet & "&stampante_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter & "='+ $('" & Me.ClientID & "_RicercaStampante_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter & "_Hidden').value +'"
                            UrlRet = UrlRet & "&qtaetich_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "_" & counter & "').value) +'"

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(2)

                            ' The drawing button appears only on the first row of each order, and
                            ' only when the TIPODOCUMENTODISEGNOPRODOTTO parameter is set and not
                            ' blank.
                            If Escaheader Then
                                If ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso Trim(ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO")) <> "" Then
                                    HTMLButton = New HtmlInputButton
                                    HTMLButton.Attributes.Add("class", "ButtonFilePdf")
                                    Dim stringa As String = "app=" & HttpUtility.JavaScriptStringEncode(Request("app"))
                                    stringa += "&page=2"
                                    stringa += "&azione=visualizzatavolaprodotto"
                                    ' The product code goes through Utility.ValidateString before
                                    ' it is placed in the JavaScript literal, and is then
                                    ' URI-encoded at click time.
                                    stringa += "&prodotto='+ encodeURIComponent('" & Utility.ValidateString(If(EleToPrint.CodiceProdotto, ""), TelnoVan.TelnoVan.MatchType.Standard) & "') +'"
                                    ' The drawing is loaded into Container4, the same container
                                    ' the printer pickers use for their popups.
                                    HTMLButton.Attributes.Add("onclick", "AjaxExecute('" & stringa & "','" & Me.ClientID & "_Container4','POST');")
                                    Cella.Controls.Add(HTMLButton)
                                Else
                                    Cella.Text = " "
                                End If
                            Else
                                Cella.Text = " "
                            End If

                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(2)

                            ' Only the last copy of a configuration gets the add button; earlier
                            ' copies get a non-breaking space.
                            If counter <> numerostampe Then
                                Cella.Text = "&nbsp;"
                            Else
                                HTMLButton = New HtmlInputButton
                                HTMLButton.Attributes.Add("class", "ButtonAdd")
                                ' Records each configuration's current row count. For example,
                                ' order 12 with configuration 5 and two rows adds
                                ' &numetichtostamp_12_5=2. The confirm button sends this list, so
                                ' ControllaDatiStampaTavola knows how many rows to read.
                                newUrl = newUrl & "&numetichtostamp_" & EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "=" & counter
                                ' SortedList.Add throws on a key it already holds, so the same
                                ' order listed twice ends in the Catch and returns Nothing.
                                SortListUrl.Add(EleToPrint.Chiave & "_" & ElementoStampa.Chiave & "-" & counter, HTMLButton)

                                Cella.Controls.Add(HTMLButton)
                            End If
                            Riga.Cells.Add(Cella)

                            Tabellina.Rows.Add(Riga)

                            Escaheader = False

                        Next
                    Next


                    ' This loop runs after each order but walks the shared list. Each button's
                    ' onclick is therefore rebuilt with UrlRet and newUrl as they stand at that
                    ' moment.
                    For Each ValKey As Collections.DictionaryEntry In SortListUrl
                        Dim newUrlEleme As String = ""
                        Dim Button As HtmlInputButton = ValKey.Value

                        ' Splits the key at '-' into the order_configuration pair and its row
                        ' count, then raises only that pair's count in a copy of newUrl. The
                        ' string part plus 1 is numeric addition. For example, key 12_5-2 turns
                        ' &numetichtostamp_12_5=2 into &numetichtostamp_12_5=3 and leaves the
                        ' other pairs unchanged.
                        newUrlEleme = newUrlEleme & newUrl.Replace("&numetichtostamp_" & ValKey.Key.ToString().Split("-")(0) & "=" & ValKey.Key.ToString().Split("-")(1), "&numetichtostamp_" & ValKey.Key.ToString().Split("-")(0) & "=" & (ValKey.Key.ToString().Split("-")(1) + 1))

                        ' Reposts the window into the container named by the container2 parameter
                        ' with the raised count. The table is redrawn with one more row for that
                        ' configuration, and the fragments in UrlRet carry over the values already
                        ' entered.
                        Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowprinttav');DeActivateFunctionKeyList('toolwindowprinttav');AjaxExecute('" & UrlRet & newUrlEleme & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprinttav');")

                    Next
                Next

                ' The closing row holds the confirm button.
                Riga = New TableRow
                Cella = New TableCell
                Cella.ColumnSpan = 7
                Cella.HorizontalAlign = HorizontalAlign.Right
                HTMLButton = New HtmlInputButton
                HTMLButton.ID = "ButtonConferma"
                HTMLButton.Attributes.Add("class", "ButtonBlue")
                ' The confirm URL carries every row's values, every configuration's row count and
                ' confermato=true.
                HTMLButton.Attributes.Add("onclick", "DeActivateActionKeyList('windowprinttav');DeActivateFunctionKeyList('toolwindowprinttav');AjaxExecute('" & UrlRet & newUrl & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprinttav');")

                ' The label comes from the Language table when it has the conferma key, otherwise
                ' the key itself is shown.
                If Language.ContainsKey("conferma") Then
                    HTMLButton.Value = Language("conferma")
                Else
                    HTMLButton.Value = "conferma"
                End If

                Cella.Controls.Add(HTMLButton)
                Riga.Cells.Add(Cella)
                Tabellina.Rows.Add(Riga)
            End If

            GeneraWindowStampaTavole_Dati = Tabellina
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Callers receive Nothing here, not a table, after the exception has been logged.
            GeneraWindowStampaTavole_Dati = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks a confirmed print request. Returns an empty string when at least one selected
    ''' configuration has a row with a quantity above zero, and at_selezionastampa when none has.
    ''' Returns er_controlladatistampatavola after logging any exception.
    ''' </summary>
    Private Function ControllaDatiStampaTavola() As String
        Dim DBDatiGlobali As New System.Data.Odbc.OdbcConnection
        Try
            ' The connection is opened here and closed again in Finally on every path.
            DBDatiGlobali.ConnectionString = Login.DBAziendaString
            DBDatiGlobali.Open()

            Dim Arraystampe As ArrayList = Nothing

            Dim OrdineVal As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            OrdineVal = New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione()

            Dim QtaEtich As Integer = 0
            Dim TrovaQta As Boolean = False

            ' keyordini is a comma-separated list of order keys, and blank entries and the text
            ' null are skipped. For example, 12,,null,15 checks only orders 12 and 15.
            For Each ele_ord As String In Trim(Request("keyordini")).Split(",")
                If (ele_ord Is Nothing OrElse ele_ord.Trim() = "" OrElse ele_ord.Trim() = "null") = False Then
                    OrdineVal = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBDatiGlobali, ele_ord, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
                    ' A key whose row comes back without a positive Chiave aborts the whole check
                    ' through the Catch, so one unknown order returns the error code.
                    If OrdineVal.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & ele_ord)
                    End If

                    Arraystampe = FunzioniStampe.RecuperaConfigurazioni(DBDatiGlobali, PWKernel.FunzioniStampe.Tipologia.TipoDocumento, "", OrdineVal.CodiceProdotto, 0, "", Login.Utente, Trim(Request("findformato")), Trim(Request("findstampante")))

                    If Not Arraystampe Is Nothing AndAlso Not Arraystampe Is DBNull.Value AndAlso Arraystampe.Count > 0 Then
                        For Each ElementoStampa As PWKernel.FunzioniStampe.ConfigurazioneStampa In Arraystampe
                            ' numetichtostamp must be posted for every order and configuration
                            ' pair, as the confirm URL does through newUrl. A missing or
                            ' non-numeric value throws and returns the error code.
                            Dim numeroEtichette As Integer = Integer.Parse(Trim(Request("numetichtostamp_" & OrdineVal.Chiave & "_" & ElementoStampa.Chiave)))
                            For counter As Integer = 1 To numeroEtichette

                                QtaEtich = 0
                                ' A blank quantity counts as zero. This Integer.Parse accepts a
                                ' sign, so a negative quantity is simply treated as not positive.
                                If Trim(Request("qtaetich_" & OrdineVal.Chiave & "_" & ElementoStampa.Chiave & "_" & counter)) <> "" Then
                                    QtaEtich = Integer.Parse(Request("qtaetich_" & OrdineVal.Chiave & "_" & ElementoStampa.Chiave & "_" & counter))
                                End If

                                If QtaEtich > 0 Then
                                    ' The selection flag belongs to the configuration, not the
                                    ' row, and must parse as a Boolean. The first row found with
                                    ' both a positive quantity and the flag set ends the search.
                                    If Trim(Request("stampa_" & OrdineVal.Chiave & "_" & ElementoStampa.Chiave)) <> "" AndAlso Boolean.Parse(Trim(Request("stampa_" & OrdineVal.Chiave & "_" & ElementoStampa.Chiave))) = True Then
                                        TrovaQta = True
                                        Exit For
                                    End If
                                End If

                            Next

                            ' Exit For leaves only the innermost loop, so the flag is tested again
                            ' to break out of the configuration loop.
                            If TrovaQta Then
                                Exit For
                            End If
                        Next
                    End If


                End If
                ' The same test stops the loop over orders once a printable row has been found.
                If TrovaQta Then
                    Exit For
                End If
            Next

            ' This return is also reached when keyordini is blank or no order has any
            ' configurations.
            If TrovaQta = False Then
                Return "at_selezionastampa"
            End If

            DBDatiGlobali.Close()

            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladatistampatavola"
        Finally
            ' Closes the connection on the early return and after an exception, which skip the
            ' Close above.
            If DBDatiGlobali.State <> ConnectionState.Closed Then
                DBDatiGlobali.Close()
            End If
        End Try
    End Function

End Class
