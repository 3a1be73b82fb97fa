' Renders and validates the distinta print window of the production-order user control.
' GeneraWindowStampaDistintaPrz_Dati turns each selected order and each of its RC_DISTINTA print
' configurations into one or more table rows. It restores earlier choices from request fields
' keyed by order key, configuration key and label slot, and builds a client-side URL that posts
' those fields back. ControllaDatiStampaDistinta later reads the same fields, reloading orders and
' configurations with the same format and printer filters so the keys line up, and reports whether
' anything is to be printed. The field names written by the first method (numetichtostamp_,
' stampa_, qtaetich_, stampante_) must stay in step with those read by the second.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports TelnoVan.TelnoVan
Imports PWKernel

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    'Dichiarazione Oggetti Pagina

    Private Function GeneraWindowStampaDistintaPrz_Dati(ByRef DBdata As OdbcConnection, ByRef Url As String, ByVal ListaEleToPrint As ArrayList) As Table
        ' Returns the filled table, or an empty styled table when the list is Nothing or empty, or
        ' Nothing after any exception is logged. Each row holds cells for order, product, format,
        ' printer, print check, quantity, PDF button and add button, and descriptive cells stay
        ' blank when they repeat the previous row.
        Try
            Dim ListaFormato As ArrayList = Nothing
            Dim ButtonSubToPrint As HtmlControls.HtmlInputButton = Nothing

            Dim CheckStampa As HtmlControls.HtmlInputCheckBox = Nothing

            Dim PopUpStampante As PopUpRicerca.PopupRicerca = Nothing

            Dim TabellaEtich As New Table
            TabellaEtich.CssClass = "CoolGridSmall"
            TabellaEtich.ID = "TableEtich"
            TabellaEtich.Width = Unit.Percentage(100)
            TabellaEtich.CellSpacing = 0
            TabellaEtich.CellPadding = 0

            Dim Riga As TableRow = Nothing
            Dim Cella As TableCell = Nothing
            Dim Testo As TextBox = Nothing

            Dim ButtonSubFormatToPrint As HtmlControls.HtmlInputButton = Nothing

            Dim ListaProduzioni As ArrayList = Nothing

            If Not ListaEleToPrint Is Nothing AndAlso Not ListaEleToPrint Is DBNull.Value AndAlso ListaEleToPrint.Count > 0 Then
                Dim Url1 As String = ""
                ' ListaAddEtich maps "order_config-slots" to the add button on each
                ' configuration's last row, and ListaStringAddEtich collects one
                ' "&numetichtostamp_order_config=slots" pair per configuration; neither is reset
                ' between orders, so both grow across the whole list.
                Dim ListaAddEtich As New SortedList
                Dim ListaStringAddEtich As String = ""
                ' Url1 starts from the caller's URL and is extended with JavaScript fragments;
                ' each "'+expr+'" piece closes the single-quoted string later passed to
                ' AjaxExecute, so checkbox, printer and quantity values are read in the browser at
                ' click time.
                Url1 = Url

                Dim primadistinta As Boolean = False
                Dim primoordine As Boolean = False
                Dim primoprodotto As Boolean = False
                Dim primoformato As Boolean = False
                Dim QtaEtich As Integer = 0
                Dim codiceprodotto As String = ""
                Dim formatoprodotto As String = ""
                Dim numeroordine As String = ""

                Dim NumEtich As Integer = 1
                Dim primagiro As Boolean = True

                For Each oEle As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione In ListaEleToPrint
                    ' NumEtich is reset to 1 per order but not per configuration, so a
                    ' configuration with no posted numetichtostamp value takes the slot count of
                    ' the previous configuration of the same order.
                    NumEtich = 1
                    ' ControllaDatiStampaDistinta repeats this call with the same findformato and
                    ' findstampante filters, so the configuration keys in the rendered field names
                    ' match the ones it reads.
                    ListaFormato = FunzioniStampe.RecuperaConfigurazioni(DBdata, PWKernel.FunzioniStampe.Tipologia.RC_DISTINTA, "", oEle.CodiceProdotto, 0, "", Login.Utente, (Request("findformato") & "").Trim, (Request("findstampante") & "").Trim)

                    QtaEtich = 0
                    codiceprodotto = ""
                    formatoprodotto = ""
                    numeroordine = ""
                    ' Resetting these trackers per order puts the order number, product and PDF
                    ' button on the order's first row, and the print checkbox on the first slot of
                    ' each configuration whose key is not 0.
                    primagiro = True

                    For Each oElc As PWKernel.FunzioniStampe.ConfigurazioneStampa In ListaFormato
                        ' A posted numetichtostamp value sets how many label slots this
                        ' configuration gets; a non-numeric value makes Integer.Parse throw and
                        ' the method return Nothing.
                        If (Request("numetichtostamp_" & oEle.Chiave & "_" & oElc.Chiave) & "").Trim <> "" Then
                            NumEtich = Integer.Parse((Request("numetichtostamp_" & oEle.Chiave & "_" & oElc.Chiave) & "").Trim)
                        End If

                        ' One row per label slot; the slot number becomes part of the printer and
                        ' quantity field names.
                        For NumEtichetta As Integer = 1 To NumEtich
                            primadistinta = False
                            primoordine = False
                            primoprodotto = False
                            primoformato = False

                            ' QtaEtich holds the previous row's configuration key, so
                            ' primadistinta is true only on a configuration's first slot.
                            If QtaEtich <> oElc.Chiave Then
                                primadistinta = True
                                QtaEtich = oElc.Chiave
                            End If

                            If codiceprodotto <> oEle.CodiceProdotto Then
                                primoprodotto = True
                                codiceprodotto = oEle.CodiceProdotto
                            End If

                            ' The format is compared with the previous row's format even across
                            ' configurations, so consecutive configurations with the same format
                            ' show it only once.
                            If formatoprodotto <> oElc.Formato Then
                                primoformato = True
                                formatoprodotto = oElc.Formato
                            End If

                            If numeroordine <> oEle.NumeroOrdine Then
                                primoordine = True
                                numeroordine = oEle.NumeroOrdine
                            End If

                            Riga = New TableRow
                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(15)
                            Cella.CssClass = "textTruncate"
                            If primoordine Then
                                Cella.Text = oEle.NumeroOrdine
                            Else
                                Cella.Text = ""
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(20)
                            Cella.CssClass = "textTruncate"
                            If primoprodotto Then
                                Cella.Text = oEle.CodiceProdotto & " - " & oEle.DescProd
                            Else
                                Cella.Text = ""
                            End If
                            If primoprodotto Then
                                Cella.ToolTip = oEle.CodiceProdotto & " - " & oEle.DescProd
                            Else
                                Cella.ToolTip = ""
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(18)
                            Cella.CssClass = "textTruncate"
                            If primoformato Then
                                Cella.Text = oElc.Formato
                            Else
                                Cella.Text = ""
                            End If
                            If primoformato Then
                                Cella.ToolTip = oElc.Formato
                            Else
                                Cella.ToolTip = ""
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(20)
                            Cella.CssClass = "textTruncate"

                            ' Each slot gets its own printer lookup with an ID built from order,
                            ' configuration and slot; its hidden field, read by the "_Hidden"
                            ' fragment added to Url1, carries the chosen CHIAVE.
                            PopUpStampante = New PopUpRicerca.PopupRicerca(Login, "RicercaStampante_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta, "an_stampanti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
                            PopUpStampante.CodeField = "CHIAVE"
                            PopUpStampante.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.Codice
                            PopUpStampante.Width = Unit.Percentage(80)
                            ' A posted printer takes precedence over the configuration's default
                            ' printer, so a reload keeps the user's choice.
                            If (Request("stampante_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta) & "").Trim <> "" Then
                                PopUpStampante.Value = (Request("stampante_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta) & "").Trim
                            Else
                                PopUpStampante.Value = oElc.Stampante
                            End If
                            Cella.Controls.Add(PopUpStampante)

                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(10)
                            Cella.CssClass = "textTruncate"

                            ' The checkbox exists once per configuration, which is why
                            ' ControllaDatiStampaDistinta reads stampa_ without a slot number.
                            If primadistinta Then
                                Cella.HorizontalAlign = HorizontalAlign.Center
                                CheckStampa = New HtmlControls.HtmlInputCheckBox
                                CheckStampa.ID = "CheckStampa_" & oEle.Chiave & "_" & oElc.Chiave
                                ' Defaults to checked on first display; on reload the "true" or
                                ' "false" posted from the .checked fragment is converted with
                                ' CBool.
                                If (Request("stampa_" & oEle.Chiave & "_" & oElc.Chiave) & "").Trim <> "" Then
                                    CheckStampa.Checked = CBool((Request("stampa_" & oEle.Chiave & "_" & oElc.Chiave) & "").Trim)
                                Else
                                    CheckStampa.Checked = True
                                End If
                                ' Only the first slot adds the stampa_ fragment, so each
                                ' configuration posts one checkbox value.
                                Url1 &= "&stampa_" & oEle.Chiave & "_" & oElc.Chiave & "='+encodeURIComponent(" & Me.ClientID & "_CheckStampa_" & oEle.Chiave & "_" & oElc.Chiave & ".checked) +'"
                                Cella.Controls.Add(CheckStampa)
                            Else
                                Cella.Text = " "
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(13)
                            Cella.HorizontalAlign = HorizontalAlign.Right
                            Testo = New TextBox
                            Testo.Width = Unit.Percentage(50)
                            Testo.ID = "TextQuantitaEtich_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta
                            Testo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                            Testo.CssClass = "InputWhiteRight"
                            ' NumberStyles.None accepts digits only, so "3" stays "3" while "-1"
                            ' or "2.5" makes the parse throw and the method return Nothing.
                            If (Request("qtaetich_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta) & "").Trim <> "" Then
                                Testo.Text = CStr(Integer.Parse(Trim(Request("qtaetich_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta)), System.Globalization.NumberStyles.None))
                            Else
                                ' With no posted quantity, only a single-slot configuration is
                                ' prefilled with 1; slots of a multi-slot configuration start
                                ' empty.
                                If NumEtich = 1 Then
                                    Testo.Text = CStr(1)
                                End If
                            End If
                            Cella.Controls.Add(Testo)
                            Riga.Cells.Add(Cella)

                            ' The printer value is appended as read from the hidden field, while
                            ' the quantity is passed through encodeURIComponent.
                            Url1 &= "&stampante_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta & "='+ $('" & Me.ClientID & "_RicercaStampante_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta & "_Hidden').value +'"
                            Url1 &= "&qtaetich_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta & "='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantitaEtich_" & oEle.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta & "').value) +'"

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(2)
                            ' primagiro is true only on the order's first row, so each order gets
                            ' one PDF button that posts azione=reportdistinta for that order into
                            ' Container4.
                            If primagiro Then
                                ButtonSubFormatToPrint = New HtmlControls.HtmlInputButton
                                ButtonSubFormatToPrint.Attributes.Add("class", "ButtonFilePdf")
                                Dim EventoJs As String = "app=" & Request("app")
                                EventoJs &= "&page=" & Request("page")
                                EventoJs &= "&azione=reportdistinta"
                                EventoJs &= "&chiaveordine=" & oEle.Chiave
                                GeneraUrl(EventoJs, True, True, True)
                                ButtonSubFormatToPrint.Attributes.Add("onclick", "AjaxExecute('" & EventoJs & "','" & Me.ClientID & "_Container4','POST');")
                                Cella.Controls.Add(ButtonSubFormatToPrint)
                            Else
                                Cella.Text = " "
                            End If
                            Riga.Cells.Add(Cella)

                            Cella = New TableCell
                            Cella.Width = Unit.Percentage(2)
                            ' The add button sits on the configuration's last slot; for order 12,
                            ' configuration 3 with two slots its key is "12_3-2", kept until the
                            ' onclick is built after the order's rows.
                            If NumEtichetta = NumEtich Then
                                ButtonSubFormatToPrint = New HtmlControls.HtmlInputButton
                                ButtonSubFormatToPrint.Attributes.Add("class", "ButtonAdd")
                                ListaStringAddEtich &= "&numetichtostamp_" & oEle.Chiave & "_" & oElc.Chiave & "=" & NumEtichetta
                                ListaAddEtich.Add(oEle.Chiave & "_" & oElc.Chiave & "-" & NumEtichetta, ButtonSubFormatToPrint)
                                Cella.Controls.Add(ButtonSubFormatToPrint)
                            Else
                                Cella.Text = "&nbsp;"
                            End If
                            Riga.Cells.Add(Cella)
                            TabellaEtich.Rows.Add(Riga)
                            primagiro = False
                        Next
                    Next

                    ' After each order, every add button collected so far gets an onclick built
                    ' from the current Url1 and ListaStringAddEtich.
                    Dim item As IDictionaryEnumerator = ListaAddEtich.GetEnumerator()
                    While item.MoveNext()
                        Dim itemkey As DictionaryEntry = item.Current

                        Dim UrlAddEtich As String = ""

                        Dim ButAggiungi As HtmlControls.HtmlInputButton = itemkey.Value

                        ' The button's own count is replaced by count+1: with key "12_3-2",
                        ' "&numetichtostamp_12_3=2" becomes "&numetichtostamp_12_3=3", so the
                        ' reloaded window shows one more slot for that configuration while the
                        ' others keep theirs.
                        UrlAddEtich &= ListaStringAddEtich.Replace("&numetichtostamp_" & itemkey.Key.ToString.Split("-")(0) & "=" & itemkey.Key.ToString.Split("-")(1), "&numetichtostamp_" & itemkey.Key.ToString.Split("-")(0) & "=" & CDbl(itemkey.Key.ToString.Split("-")(1)) + 1)

                        ' Clicking disables the window's key lists and reposts the whole window
                        ' into the container2 target, carrying every current value through Url1.
                        ButAggiungi.Attributes.Add("onclick", "DeActivateActionKeyList('windowprintdis');DeActivateFunctionKeyList('toolwindowprintdis');AjaxExecute('" & Url1 & UrlAddEtich & "','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprintdis');")
                    End While
                Next

                Riga = New TableRow
                Cella = New TableCell
                Cella.ColumnSpan = 7
                Cella.HorizontalAlign = HorizontalAlign.Right
                ButtonSubToPrint = New HtmlControls.HtmlInputButton
                ButtonSubToPrint.ID = "ButtonConferma"
                ButtonSubToPrint.Attributes.Add("class", "ButtonBlue")
                ' Confirm posts the same fields with the unchanged slot counts plus
                ' confermato=true, which is the input ControllaDatiStampaDistinta checks.
                ButtonSubToPrint.Attributes.Add("onclick", "DeActivateActionKeyList('windowprintdis');DeActivateFunctionKeyList('toolwindowprintdis');AjaxExecute('" & Url1 & ListaStringAddEtich & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowprintdis');")
                ' Falls back to the literal key when the language table has no entry.
                If Language.ContainsKey("conferma") Then
                    ButtonSubToPrint.Value = Language("conferma")
                Else
                    ButtonSubToPrint.Value = "conferma"
                End If
                Cella.Controls.Add(ButtonSubToPrint)
                Riga.Cells.Add(Cella)
                TabellaEtich.Rows.Add(Riga)

            End If
            Return TabellaEtich

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" when at least one label is to be printed, "at_selezionastampa" when none is, and
    ''' "er_controlladatistampadistinta" after any exception, which is logged.
    ''' </summary>
    Private Function ControllaDatiStampaDistinta() As String
        Dim DBdata As New OdbcConnection
        Try
            DBdata.ConnectionString = Login.DBAziendaString
            DBdata.Open()
            Dim ListaFormato As ArrayList = Nothing

            Dim EleOrdine As New PWKernel.FunzioniOrdiniProduzione.OrdineProduzione
            Dim numetic As Integer = 0
            Dim QtaToPrint As Boolean = False

            ' keyordini is a comma-separated list of order keys; blank entries and the text "null"
            ' are skipped, while a non-integer key makes CInt throw.
            For Each K As String In (Request("keyordini") & "").Trim.Split(",")
                If (K & "").Trim <> "" AndAlso (K & "").Trim <> "null" Then
                    EleOrdine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBdata, CInt(K), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.AllaFine)
                    ' An order that cannot be loaded aborts the check through the catch block,
                    ' which logs the key-bearing message and returns the error code.
                    If EleOrdine.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaRigaOrdineProduzione_" & K)
                    End If
                    ListaFormato = FunzioniStampe.RecuperaConfigurazioni(DBdata, PWKernel.FunzioniStampe.Tipologia.RC_DISTINTA, "", EleOrdine.CodiceProdotto, 0, "", Login.Utente, (Request("findformato") & "").Trim, (Request("findstampante") & "").Trim)
                    If Not ListaFormato Is Nothing AndAlso Not ListaFormato Is DBNull.Value AndAlso ListaFormato.Count > 0 Then
                        For Each oElc As PWKernel.FunzioniStampe.ConfigurazioneStampa In ListaFormato
                            ' Every configuration needs a posted numetichtostamp value, which the
                            ' confirm button's ListaStringAddEtich supplies; a missing one makes
                            ' Integer.Parse throw.
                            Dim NumEtichDaStampare As Integer = Integer.Parse((Request("numetichtostamp_" & EleOrdine.Chiave & "_" & oElc.Chiave) & "").Trim)
                            For NumEtichetta As Integer = 1 To NumEtichDaStampare
                                numetic = 0
                                ' A slot counts only if its quantity parses above zero and its
                                ' configuration's stampa_ flag parses as true; the first such slot
                                ' ends all three loops through the QtaToPrint exits.
                                If (Request("qtaetich_" & EleOrdine.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta) & "").Trim <> "" Then
                                    numetic = Integer.Parse(Request("qtaetich_" & EleOrdine.Chiave & "_" & oElc.Chiave & "_" & NumEtichetta))
                                End If

                                If numetic > 0 Then
                                    If (Request("stampa_" & EleOrdine.Chiave & "_" & oElc.Chiave) & "").Trim <> "" AndAlso Boolean.Parse((Request("stampa_" & EleOrdine.Chiave & "_" & oElc.Chiave) & "").Trim) Then
                                        QtaToPrint = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If QtaToPrint Then
                                Exit For
                            End If
                        Next
                    End If
                End If
                If QtaToPrint Then
                    Exit For
                End If
            Next
            If Not QtaToPrint Then
                Return "at_selezionastampa"
            End If
            ' The Finally block also closes the connection on the early "at_selezionastampa"
            ' return and on the error path.
            DBdata.Close()
            Return ""

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_controlladatistampadistinta"
        Finally
            If DBdata.State <> ConnectionState.Closed Then
                DBdata.Close()
            End If
        End Try
    End Function
End Class
