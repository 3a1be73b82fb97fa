Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"

    'Dichiarazione del formato dei decimali
    'Dichiarazione del numero dei decimali

#End Region

#Region "Metodi"

    ''' <summary>
    ''' Modifica la riga fattura
    ''' </summary>
    '''<remarks></remarks>
    Private Sub ModificaRigaInTransito()
        ' The read, the commission calculation and the update all use this one connection and
        ' transaction. Either every change is saved or none is.
        Dim Connessione As New Odbc.OdbcConnection
        Dim Transazione As Odbc.OdbcTransaction = Nothing

        Try
            'Apertura connessione
            Connessione.ConnectionString = Login.DBAziendaString
            Connessione.Open()

            'Inizio della transazione
            Transazione = Connessione.BeginTransaction

            'Ricaviamo l'oggetto RigaFatturaInTransito che mi serve per prendermi il tipo riga che è un dato verificare nella modifica della riga
            Dim RigaFattura As PWKernel.FunzioniFattureVendita.RigaFatturaInTransito = FunzioniFattureVendita.RecuperaRigaFatturaVendita_InTransito(Connessione, Transazione, CInt(Request("chiaveriga")))

            'Verifica e recupera la quantità
            Dim Quantita As Decimal = 0
            If If(Request("quantita"), "").Trim() <> "" Then
                ' Commas are turned into dots before parsing with FormatoDecimali, so "1,5" and
                ' "1.5" read the same if that format uses the dot. A value carrying both
                ' separators, such as "1.234,5", becomes "1.234.5" and throws. Any parse failure
                ' aborts the whole edit and rolls it back. The same rule applies to every field
                ' parsed this way below.
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera il prezzo
            Dim Prezzo As Decimal = 0
            If If(Request("prezzo"), "").Trim() <> "" Then
                Prezzo = Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 1
            Dim Sconto1 As Decimal = 0
            If If(Request("sconto1"), "").Trim() <> "" Then
                Sconto1 = Decimal.Parse(Request("sconto1").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 2
            Dim Sconto2 As Decimal = 0
            If If(Request("sconto2"), "").Trim() <> "" Then
                Sconto2 = Decimal.Parse(Request("sconto2").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 3
            Dim Sconto3 As Decimal = 0
            If If(Request("sconto3"), "").Trim() <> "" Then
                Sconto3 = Decimal.Parse(Request("sconto3").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 4
            Dim Sconto4 As Decimal = 0
            If If(Request("sconto4"), "").Trim() <> "" Then
                Sconto4 = Decimal.Parse(Request("sconto4").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 5
            Dim Sconto5 As Decimal = 0
            If If(Request("sconto5"), "").Trim() <> "" Then
                Sconto5 = Decimal.Parse(Request("sconto5").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 6
            Dim Sconto6 As Decimal = 0
            If If(Request("sconto6"), "").Trim() <> "" Then
                Sconto6 = Decimal.Parse(Request("sconto6").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 7
            Dim Sconto7 As Decimal = 0
            If If(Request("sconto7"), "").Trim() <> "" Then
                Sconto7 = Decimal.Parse(Request("sconto7").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 8
            Dim Sconto8 As Decimal = 0
            If If(Request("sconto8"), "").Trim() <> "" Then
                Sconto8 = Decimal.Parse(Request("sconto8").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 9
            Dim Sconto9 As Decimal = 0
            If If(Request("sconto9"), "").Trim() <> "" Then
                Sconto9 = Decimal.Parse(Request("sconto9").Replace(",", "."), FormatoDecimali)
            End If
            'Verifica e recupera lo sconto 10
            Dim Sconto10 As Decimal = 0
            ' The tenth discount is read from the "scontonc" field, not "sconto10". It is saved on
            ' the line, but CalcolaProvvigioni below receives only discounts 1 to 9.
            If If(Request("scontonc"), "").Trim() <> "" Then
                Sconto10 = Decimal.Parse(Request("scontonc").Replace(",", "."), FormatoDecimali)
            End If

            'Verifico se è un prodotto testo e modifico la quantità che deve essere a 1
            If RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdottoTesto OrElse RigaFattura.TipoRiga = TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdottoTestoPiede Then
                ' This override happens before the sales-unit conversion, so text rows use
                ' quantity 1 even if the request sent another value.
                Quantita = 1
            End If

            'VERIFICO SE SONO ABILITATE LE FUNZIONI:
            ' - VISUALZZAPROVVIGIONI
            ' - GESTISCIPROVVIGIONI
            ' RICAVO ANCHE L'ELEMENTO DELL'INTESTATARIO O DEL RESPONSABILE

            'Varibili capo zona
            Dim CapoZona As String = ""
            ' These stay "" and 0 unless the request or CalcolaProvvigioni supplies them. Those
            ' values are what gets saved.
            Dim ProvvigioneCapoZona As Decimal = 0
            'variabili agente
            Dim Agente As String = ""
            Dim ProvvigioneAgente As Decimal = 0
            'variabili negozio
            Dim Negozio As String = ""
            Dim ProvvigioneNegozio As Decimal = 0

            ' Aggiunta gestione unità di misura vendita
            'Quantita vendita
            Dim UM = If(Request("um"), "").Trim()
            Dim QuantitaVendita As Decimal = 0
            ' Like the other numbers, this value goes through the comma-to-dot step and
            ' FormatoDecimali.
            If If(Request("quantitavendita"), "").Trim() <> "" Then
                QuantitaVendita = Decimal.Parse(Request("quantitavendita").Replace(",", "."), FormatoDecimali)
            End If
            'Prezzo vendita
            Dim PrezzoVendita As Decimal = Prezzo
            'Verifico se devo utilizzare la UM di vendita
            Dim UtilizzaUMVendita As Boolean = Login.ParametriAziendali.ContainsKey("UTILIZZAUMVENDITA") AndAlso (Login.ParametriAziendali.Item("UTILIZZAUMVENDITA") & "").trim() <> "" AndAlso Boolean.Parse(Login.ParametriAziendali.Item("UTILIZZAUMVENDITA")) AndAlso If(Request("umvend"), "").Trim() <> "" AndAlso If(Request("umvend"), "").Trim() <> "0"
            ' Sales-unit conversion runs only when four things hold: UTILIZZAUMVENDITA exists, is
            ' non-empty and parses as True, and umvend is neither empty nor "0". A parameter value
            ' that is not "True" or "False" makes Boolean.Parse throw, which rolls back the edit.
            ' Inside the branch the price is always multiplied by DatiUM.Valore: price 2.50 with
            ' Valore 12 gives PrezzoVendita 30. The unconverted Prezzo is still passed separately
            ' to the save call.
            If UtilizzaUMVendita = True Then
                'Recupero il prodotto UM da prod_um
                Dim DatiUM As PWKernel.FunzioniProdotti.UMProdotto = FunzioniProdotti.RecuperaUMProdottoDaProdUM(Connessione, Transazione, RigaFattura.Prodotto, Request("umvend"))
                If If(DatiUM.UM, "").Trim() = "" Then
                    Throw New Exception("er_RecuperaUMProdotto_" & Request("umvend"))
                End If

                'Imposto la UM
                UM = DatiUM.UM
                'Ricalcolo la quantita
                If (QuantitaVendita <= 0) Then
                    ' The quantity is derived only when the client did not send a positive sales
                    ' quantity. With quantity 3 and Valore 12 it becomes 36. For text rows the
                    ' quantity is already forced to 1 here, so the result equals Valore.
                    QuantitaVendita = Quantita * DatiUM.Valore
                End If
                'Ricalcolo il prezzo
                PrezzoVendita = PrezzoVendita * DatiUM.Valore
            End If


            ' VERIFICO SE È PRESENTE UN RESPONSABILE
            Dim DatiAnagraficaResponsabile As PWKernel.FunzioniElementi.AnagraficaElementi
            ' The responsible party is the shipping customer when one is set, otherwise the
            ' account holder. If either lookup returns no code, the edit throws. The code is
            ' needed later by CalcolaProvvigioni.
            If If(RigaFattura.ClienteSpedizione, "").Trim() <> "" Then
                ' RECUPERO I DATI DEL RESPONSABILE
                DatiAnagraficaResponsabile = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, Transazione, If(RigaFattura.ClienteSpedizione, "").Trim())

                'SI È VERIFICATO UN ERRORE DURANTE IL PRELIEVO DELL'ANAGRAFICA
                If If(DatiAnagraficaResponsabile.Codice, "").Trim() = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & If(RigaFattura.ClienteSpedizione, "").Trim())
                End If
            Else
                ' NON È PRESENTE UN RESPONSABILE, RECUPERO LA CHIAVE DELL'INTESTATARIO
                DatiAnagraficaResponsabile = FunzioniElementi.PrelevaAnagraficaElementi(Connessione, Transazione, If(RigaFattura.CodiceIntestatario, "").Trim())

                'SI È VERIFICATO UN ERRORE DURANTE IL PRELIEVO DELL'ANAGRAFICA
                If If(DatiAnagraficaResponsabile.Codice, "").Trim() = "" Then
                    Throw New Exception("er_PrelevaAnagraficaElementi_" & If(RigaFattura.CodiceIntestatario, "").Trim())
                End If
            End If

            ' Commissions are taken from the request only when both VISUALIZZAPROVVIGIONI and
            ' GESTISCIPROVVIGIONI are true. In every other case CalcolaProvvigioni runs instead. A
            ' present but non-boolean value makes Boolean.Parse throw and the edit rolls back.
            If ListaFunzioni.ContainsKey("VISUALIZZAPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("VISUALIZZAPROVVIGIONI")) = True Then
                ' When commissions are managed by hand, each role is read only if its
                ' ABILITAPROVVIGIONE parameter is true. A disabled role keeps "" and 0.
                If ListaFunzioni.ContainsKey("GESTISCIPROVVIGIONI") AndAlso Boolean.Parse(ListaFunzioni.Item("GESTISCIPROVVIGIONI")) = True Then

                    ' Verifico se devo gestire il capozona
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONECAPOZONA") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONECAPOZONA")) = True Then

                        ' CAPOZONA
                        If If(Request("capozona"), "").Trim <> "" Then
                            ' Only the emptiness check trims. The stored value keeps any
                            ' surrounding spaces. The same applies to Agente and Negozio.
                            CapoZona = Request("capozona")
                        End If
                        ' PROVVIGIONE CAPOZONA
                        If If(Request("provvigionecapozona"), "").Trim <> "" Then
                            ProvvigioneCapoZona = Decimal.Parse(Request("provvigionecapozona").Replace(",", "."), FormatoDecimali)
                        End If
                    End If

                    'Verifico se devo gestire l'agente
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONEAGENTE") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONEAGENTE")) = True Then
                        ' AGENTE
                        If If(Request("agente"), "").Trim <> "" Then
                            Agente = Request("agente")
                        End If
                        ' PROVVIGIONE AGENTE
                        If If(Request("provvigioneagente"), "").Trim <> "" Then
                            ProvvigioneAgente = Decimal.Parse(Request("provvigioneagente").Replace(",", "."), FormatoDecimali)
                        End If
                    End If

                    'Verifico se devo gestire il negozio
                    If ListaParametri.ContainsKey("ABILITAPROVVIGIONENEGOZIO") AndAlso Boolean.Parse(ListaParametri.Item("ABILITAPROVVIGIONENEGOZIO")) = True Then
                        ' NEGOZIO
                        If If(Request("negozio"), "").Trim() <> "" Then
                            Negozio = Request("negozio")
                        End If
                        'PROVVIGIONE NEGOZIO
                        If If(Request("provvigionenegozio"), "").Trim <> "" Then
                            ProvvigioneNegozio = Decimal.Parse(Request("provvigionenegozio").Replace(",", "."), FormatoDecimali)
                        End If
                    End If
                Else
                    'Calcolo le provvigioni
                    If Not FunzioniListini.CalcolaProvvigioni(Connessione, Transazione, CInt(Request("chiavelistinoprec")), PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, If(DatiAnagraficaResponsabile.Codice, "").Trim(), CapoZona, ProvvigioneCapoZona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) Then
                        ' This call must stay identical to the one in the outer Else. It uses the
                        ' converted PrezzoVendita and the responsible party's code. The role
                        ' variables arrive at their "" and 0 defaults.
                        Throw New Exception("er_CalcolaProvvigioni")
                    End If
                End If
            Else
                'Calcolo le provvigioni
                If Not FunzioniListini.CalcolaProvvigioni(Connessione, Transazione, CInt(Request("chiavelistinoprec")), PrezzoVendita, Sconto1, Sconto2, Sconto3, Sconto4, Sconto5, Sconto6, Sconto7, Sconto8, Sconto9, If(DatiAnagraficaResponsabile.Codice, "").Trim(), CapoZona, ProvvigioneCapoZona, Agente, ProvvigioneAgente, Negozio, ProvvigioneNegozio) Then
                    Throw New Exception("er_CalcolaProvvigioni")
                End If
            End If


            'Recupera i riferimenti
            Dim Riferimenti As String = ""
            If If(Request("riferimenti"), "").Trim <> "" Then
                Riferimenti = Request("riferimenti")
            End If

            'Data riferimento riga
            Dim DataRiferimentiRiga As Integer = 0
            ' A value that fails Utility.IsDate leaves 0. A value that passes must also convert
            ' with CInt, or the edit throws.
            If Utility.IsDate(If(Request("datariferimenti"), "")) Then
                DataRiferimentiRiga = CInt(Request("datariferimenti"))
            End If

            'Omaggio
            Dim Omaggio As Boolean = False
            ' Only the exact lowercase string "true" marks the line as free. "True" or "on" leave
            ' it False.
            If If(Request("checkomaggio"), "") = "true" Then
                Omaggio = True
            End If

            Dim CodiceProdotto As String = ""
            Dim DescrizioneProdotto As String = ""

            ' Row type 1 and RigaProdottoTesto keep the stored description.
            ' RigaProdottoTestoPiede, 4 and 5 take it from the request. Any other row type saves
            ' an empty product code and description.
            Select Case CInt(RigaFattura.TipoRiga)
                Case 1, TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdottoTesto
                    CodiceProdotto = RigaFattura.Prodotto
                    DescrizioneProdotto = RigaFattura.DescrizioneProdotto

                Case TelnoVan.TelnoVan.TipoRigaCicloAttivo.RigaProdottoTestoPiede, 4, 5
                    CodiceProdotto = RigaFattura.Prodotto
                    DescrizioneProdotto = If(Request("prodotto"), "")
            End Select

            'Modificare la riga
            If Not FunzioniFattureVendita.ModificaRigaFatturaVenditaInTransito(Connessione, Transazione, CInt(Request("chiaveriga")) _
                                                                               , CodiceProdotto _
                                                                               , Quantita _
                                                                               , PrezzoVendita _
                                                                               , Sconto1 _
                                                                               , Sconto2 _
                                                                               , Sconto3 _
                                                                               , Sconto4 _
                                                                               , Sconto5 _
                                                                               , Sconto6 _
                                                                               , Sconto7 _
                                                                               , Sconto8 _
                                                                               , Sconto9 _
                                                                               , Sconto10 _
                                                                               , If(Request("iva"), "") _
                                                                               , CapoZona _
                                                                               , ProvvigioneCapoZona _
                                                                               , Agente _
                                                                               , ProvvigioneAgente _
                                                                               , Negozio _
                                                                               , ProvvigioneNegozio _
                                                                               , Riferimenti _
                                                                               , DataRiferimentiRiga, Omaggio _
                                                                               , DescrizioneProdotto _
                                                                               , RigaFattura.Promozione _
                                                                               , If(Request("centrodicosto"), "").Trim _
                                                                               , If(Request("vocedicosto"), "").Trim _
                                                                               , If(Request("contostandard"), "").Trim _
                                                                               , UM _
                                                                               , QuantitaVendita _
                                                                               , Prezzo _
                                                                               , If(Request("commessa"), "") _
                                                                               ) Then
                ' A False return is turned into an exception, so Commit is skipped and the catch
                ' rolls back.
                Throw New Exception("er_ModificaRigaFatturaVenditaInTransito")
            End If

            'Commit
            Transazione.Commit()

            'Tabella con il risultato
            VaiAreaTransitoRigheFattura("ok_modificariga")
            'Chiudo la connessione
            Connessione.Close()
        Catch ex As Exception
            ' Transazione is still Nothing when Open or BeginTransaction fails, so there is
            ' nothing to roll back.
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            'Tabella con il risultato
            VaiAreaTransitoRigheFattura("er_modificariga")
        Finally
            'Chiudo la connessione
            If Connessione.State <> ConnectionState.Closed Then
                ' This also closes the connection on the error path. On success it was already
                ' closed above.
                Connessione.Close()
            End If
        End Try
    End Sub

    Private Sub GeneraWindowModificaPrezziProdotto()
        Dim WindowModificaPrezzi As WebWindow.WebWindow

        Try
            ' The window is filled with its table before it is added to the control tree. If the
            ' table builder fails, its error is logged there and the window is added empty.
            WindowModificaPrezzi = New WebWindow.WebWindow(Login, "windowmodificaprezziprodotto", True, Request("container2"))
            WindowModificaPrezzi.Width = 460
            WindowModificaPrezzi.Height = 225

            If Language.ContainsKey("modificaprezzi") Then
                WindowModificaPrezzi.Title = Language("modificaprezzi")
            Else
                WindowModificaPrezzi.Title = "modificaprezzi"
            End If
            GeneraWindowModificaPrezziProdotto_Tabella(WindowModificaPrezzi)

            'Deactivate della lista
            WindowModificaPrezzi.OnCloseWindow = "DeActivateActionKeyList('windowmodificaprezziprodotto');DeActivateFunctionKeyList('toolwindowmodificaprezziprodotto');"
            Me.Controls.Add(WindowModificaPrezzi)
            'Dichiaro il keyboardmanager per la window
            'Keyboard windowmodificaprezziprodotto
            Dim KeyboardButtonsListActionModificaPrezziProdotto As ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            KeyboardButtonsListActionModificaPrezziProdotto.EnterKey = Me.ClientID & "_ButtonConferma"
            'Tasto Return per confermare
            Dim KeyboardManagerActionModificaPrezziProdotto As New ControlliGrafici.KeyboardManager(Login, KeyboardButtonsListActionModificaPrezziProdotto, "windowmodificaprezziprodotto")
            Me.Controls.Add(KeyboardManagerActionModificaPrezziProdotto)
            ' Tasto finto della window
            Dim KeyboardManagerFunctionModificaPrezziProdotto As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmodificaprezziprodotto")
            Me.Controls.Add(KeyboardManagerFunctionModificaPrezziProdotto)

            ' These IDs must match the names passed to PopupRicerca as ClientID & "_Container4"
            ' and "_Container5". Renaming either breaks the product search.
            Dim ContainerModificaPrezziProdotto1 As New HtmlControls.HtmlGenericControl("DIV")
            ContainerModificaPrezziProdotto1.ID = "Container4"
            Me.Controls.Add(ContainerModificaPrezziProdotto1)

            Dim ContainerModificaPrezziProdotto2 As New HtmlControls.HtmlGenericControl("DIV")
            ContainerModificaPrezziProdotto2.ID = "Container5"
            Me.Controls.Add(ContainerModificaPrezziProdotto2)

        Catch ex As Exception
            ' The window and keyboard controls added before a failure stay on the page. Nothing
            ' after the failing step is added.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the form for the mode in modmodprezzo and a confirm button. The button posts the
    ''' fixed query values plus the live field values to container2 through AjaxExecute.
    ''' </summary>
    Private Sub GeneraWindowModificaPrezziProdotto_Tabella(ByRef Window As WebWindow.WebWindow)
        Dim UrlToCall As String

        Try
            'Preparo l'url per il ricalcolo dei prezzi dei prodotti
            UrlToCall = "app=" & Uri.EscapeDataString(If(Request("app"), ""))
            UrlToCall &= "&page=" & Uri.EscapeDataString(If(Request("page"), ""))
            UrlToCall &= "&azione=" & Uri.EscapeDataString(If(Request("azione"), ""))
            ' UrlToCall ends up inside a single-quoted JavaScript literal in the confirm button's
            ' onclick. Each "'+ ... +'" piece closes that literal, appends an expression the
            ' browser evaluates on click, and reopens it. Any fixed text added here must contain
            ' no unescaped single quote. That is why request values are passed through
            ' Uri.EscapeDataString first.
            UrlToCall &= "&modmodprezzo='+ encodeURIComponent(CheckedDataToString('" & Me.ClientID & "_cellModModPrezzo','value')) +'"
            UrlToCall &= "&confermato=true"

            'Genera l'url comprendendo tutti i parametri della pagina (Azione,Page...)
            GeneraUrl(UrlToCall, True, True, True)

            'Funzione che serve a generare l'intestazione della window
            GeneraWindowModificaPrezziProdotto_Tabella_Intestazione(Window)

            'Generazione della tabella con le informazioni base della window
            Dim TableResult As New Table
            TableResult.CssClass = "PadTable"
            TableResult.Width = Unit.Percentage(100)
            'Creazione della riga che conterrà la tabella
            Dim RowResult As New TableRow
            Dim CellResult As New TableCell
            CellResult.CssClass = "PadCell"

            'Dichiarazioni di variabili / oggetti grafici
            Dim ListItemModificaModPrezzo As WebControls.ListItem
            Dim TextBoxModificaPrezzoDistribuisci As WebControls.TextBox = Nothing
            Dim CheckModificaPrezzoEscludiSoloVal As HtmlControls.HtmlInputCheckBox = Nothing
            Dim DropModificaModCalcolo As WebControls.DropDownList = Nothing
            Dim DropModificaModApplica As WebControls.DropDownList = Nothing
            Dim ButtonConferma As HtmlControls.HtmlInputButton

            'Creo l'oggetto grafico della tabella contenente le informazioni del documento
            Dim TableDati As New Table
            TableDati.CssClass = "WhiteTable"
            TableDati.CellSpacing = 0
            TableDati.CellPadding = 3
            TableDati.Width = Unit.Percentage(100)
            Dim RowDati As New TableRow
            Dim CellDati As New TableCell

            ' Gestione di cambiamento di modifica prezzo
            Select Case If(Request("modmodprezzo"), "").Trim()
                ' An absent or empty mode falls into the product-price form, which makes it the
                ' default.
                Case "prezziprodotto", ""
                    ' Creo la nuova riga Prodotto
                    RowDati = New TableRow

                    ' Creo il testo Prodotto
                    CellDati = New TableCell
                    CellDati.Width = Unit.Percentage(30)
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("prodotto") Then
                        CellDati.Text = Language("prodotto")
                    Else
                        CellDati.Text = "prodotto"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control Prodotto
                    CellDati = New TableCell
                    CellDati.Width = Unit.Percentage(70)

                    ' Creo e personalizzo la ricerca del prodotto
                    Dim RicercaProdotto As New PopUpRicerca.PopupRicerca(Login, "RicercaProdotto", "an_prod", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5")
                    RicercaProdotto.CodeField = "CODICE"
                    RicercaProdotto.DescriptionField = "DESCRIZIONE"
                    RicercaProdotto.Width = Unit.Percentage(90)

                    ' Se presente il valore del prodotto viene impostato
                    If If(Request("prodotto"), "").Trim() <> "" Then
                        RicercaProdotto.Value = Request("prodotto")
                    End If

                    ' Aggiungo la ricerca del prodotto
                    CellDati.Controls.Add(RicercaProdotto)
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    ' Creo la nuova riga Prezzo
                    RowDati = New TableRow

                    ' Creo il testo Prezzo
                    CellDati = New TableCell
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("prezzo") Then
                        CellDati.Text = Language("prezzo")
                    Else
                        CellDati.Text = "prezzo"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control Prezzo
                    CellDati = New TableCell

                    ' Creo e personalizzo la casella del prezzo
                    Dim TextBoxNuovoPrezzo As New WebControls.TextBox
                    TextBoxNuovoPrezzo.ID = "TextPrezzo"
                    TextBoxNuovoPrezzo.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxNuovoPrezzo.CssClass = "InputWhiteRight"
                    TextBoxNuovoPrezzo.Width = Unit.Pixel(80)

                    ' Se presente il prezzo viene impostato
                    If If(Request("prezzo"), "").Trim() <> "" Then
                        ' Rounds to NumeroDecimaliValori using Math.Round's default banker's
                        ' rounding. With 2 decimals, 12.3456 shows 12.35 and 12.345 shows 12.34. A
                        ' malformed price throws, and the whole table is skipped.
                        TextBoxNuovoPrezzo.Text = Math.Round(Decimal.Parse(Request("prezzo").Replace(",", "."), FormatoDecimali), NumeroDecimaliValori)
                    End If

                    ' Aggiungo la casella del prezzo
                    CellDati.Controls.Add(TextBoxNuovoPrezzo)
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    'Aggiungo i valori per prezzi prodotto
                    UrlToCall &= "&prodotto='+ encodeURIComponent($('" & Me.ClientID & "_RicercaProdotto_Hidden').value)+'"
                    ' These client IDs depend on the control IDs "RicercaProdotto" and
                    ' "TextPrezzo" set above. Renaming a control means updating its reference
                    ' here.
                    UrlToCall &= "&prezzo='+ encodeURIComponent($('" & Me.ClientID & "_TextPrezzo').value)+'"

                Case "distribuiscivalore"
                    ' Creo la nuova riga Distribuisci Valore
                    RowDati = New TableRow

                    ' Creo il testo Distribuisci Valore
                    CellDati = New TableCell
                    CellDati.Width = Unit.Percentage(40)
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("valore") Then
                        CellDati.Text = Language("valore")
                    Else
                        CellDati.Text = "valore"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control Distribuisci Valore
                    CellDati = New TableCell
                    CellDati.Width = Unit.Percentage(60)

                    ' Creo e personalizzo la casella del Distribuisci Valore
                    TextBoxModificaPrezzoDistribuisci = New WebControls.TextBox
                    TextBoxModificaPrezzoDistribuisci.ID = "TextValore"
                    TextBoxModificaPrezzoDistribuisci.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    TextBoxModificaPrezzoDistribuisci.CssClass = "InputWhiteRight"
                    TextBoxModificaPrezzoDistribuisci.Width = Unit.Pixel(80)

                    ' Se presente il valore viene impostato
                    If If(Request("valore"), "").Trim() <> "" Then
                        TextBoxModificaPrezzoDistribuisci.Text = Math.Round(Decimal.Parse(Request("valore").Replace(",", "."), FormatoDecimali), NumeroDecimaliValori)
                    End If

                    ' Aggiungo la casella del Distribuisci Valore
                    CellDati.Controls.Add(TextBoxModificaPrezzoDistribuisci)

                    ' Aggiungo la cella del Distribuisci Valore
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    ' Creo la nuova riga Escludi solo valore
                    RowDati = New TableRow

                    ' Creo il testo Escludi solo valore
                    CellDati = New TableCell
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("escludisoloval") Then
                        CellDati.Text = Language("escludisoloval")
                    Else
                        CellDati.Text = "escludisoloval"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control Escludi solo valore
                    CellDati = New TableCell
                    CheckModificaPrezzoEscludiSoloVal = New HtmlControls.HtmlInputCheckBox
                    CheckModificaPrezzoEscludiSoloVal.ID = "CheckEscludiSoloVal"

                    ' Se il valore è presente lo imposto
                    If If(Request("escludisoloval"), "").Trim() <> "" Then
                        ' Boolean.Parse ignores case, so the "true" or "false" sent from the
                        ' checkbox's checked property round-trips. Any other text throws. The box
                        ' defaults to checked when the field is absent.
                        CheckModificaPrezzoEscludiSoloVal.Checked = Boolean.Parse(Request("escludisoloval"))
                    Else
                        CheckModificaPrezzoEscludiSoloVal.Checked = True
                    End If

                    ' Aggiungo il check
                    CellDati.Controls.Add(CheckModificaPrezzoEscludiSoloVal)
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    ' Creo la nuova riga Distribuisci
                    RowDati = New TableRow

                    ' Creo il testo Distribuisci
                    CellDati = New TableCell
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("distribuisci") Then
                        CellDati.Text = Language("distribuisci")
                    Else
                        CellDati.Text = "distribuisci"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control Distribuisci
                    CellDati = New TableCell
                    DropModificaModCalcolo = New WebControls.DropDownList
                    DropModificaModCalcolo.ID = "DropModCalcolo"
                    DropModificaModCalcolo.CssClass = "InputWhite"

                    'Aggiunge il primo valore alla lista
                    ListItemModificaModPrezzo = New WebControls.ListItem(If(Language.ContainsKey("percsuqta"), Language("percsuqta"), "percsuqta"), 0)
                    DropModificaModCalcolo.Items.Add(ListItemModificaModPrezzo)

                    'Aggiunge il secondo valore alla lista
                    ListItemModificaModPrezzo = New WebControls.ListItem(If(Language.ContainsKey("percsuval"), Language("percsuval"), "percsuval"), 1)
                    DropModificaModCalcolo.Items.Add(ListItemModificaModPrezzo)

                    'Seleziona la modalità di default oppure quella inserita dall'utente
                    If If(Request("modcalcolo"), "").Trim <> "" Then
                        ' Only "0" or "1" can be selected. Any other value makes SelectedValue
                        ' throw, and the window is left without its form. The default is "1".
                        DropModificaModCalcolo.SelectedValue = Request("modcalcolo")
                    Else
                        'Per default prende percsuval
                        DropModificaModCalcolo.SelectedValue = 1
                    End If

                    ' Aggiungo la lista
                    CellDati.Controls.Add(DropModificaModCalcolo)
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    ' Creo la nuova riga applica
                    RowDati = New TableRow

                    ' Creo il testo applica
                    CellDati = New TableCell
                    CellDati.CssClass = "BlueCell"
                    If Language.ContainsKey("applicazione") Then
                        CellDati.Text = Language("applicazione")
                    Else
                        CellDati.Text = "applicazione"
                    End If
                    RowDati.Cells.Add(CellDati)

                    ' Creo il control applica
                    CellDati = New TableCell
                    DropModificaModApplica = New WebControls.DropDownList
                    DropModificaModApplica.ID = "DropModApplica"
                    DropModificaModApplica.CssClass = "InputWhite"

                    'Aggiunge il primo valore alla lista
                    ListItemModificaModPrezzo = New WebControls.ListItem(If(Language.ContainsKey("aggiungivalori"), Language("aggiungivalori"), "aggiungivalori"), 0)
                    DropModificaModApplica.Items.Add(ListItemModificaModPrezzo)

                    'Aggiunge il secondo valore alla lista
                    ListItemModificaModPrezzo = New WebControls.ListItem(If(Language.ContainsKey("sostituiscivalori"), Language("sostituiscivalori"), "sostituiscivalori"), 1)
                    DropModificaModApplica.Items.Add(ListItemModificaModPrezzo)

                    'Seleziona la modalità di default oppure quella inserita dall'utente
                    If If(Request("modapplica"), "").Trim <> "" Then
                        ' As with modcalcolo, only "0" or "1" are accepted, and "1" is the
                        ' default.
                        DropModificaModApplica.SelectedValue = Request("modapplica")
                    Else
                        'Per default prende sostituiscivalori
                        DropModificaModApplica.SelectedValue = 1
                    End If

                    ' Aggiungo la lista
                    CellDati.Controls.Add(DropModificaModApplica)
                    RowDati.Cells.Add(CellDati)

                    ' Aggiungo la riga del documento
                    TableDati.Rows.Add(RowDati)

                    ' Aggiunto gestioni distribuisci prezzo
                    UrlToCall &= "&valore='+ encodeURIComponent($('" & Me.ClientID & "_TextValore').value)+'"
                    ' The checkbox state is sent as the browser's "true" or "false", which the
                    ' parse above reads back.
                    UrlToCall &= "&escludisoloval='+encodeURIComponent($('" & Me.ClientID & "_CheckEscludiSoloVal').checked)+'"
                    UrlToCall &= "&modcalcolo='+ encodeURIComponent($('" & Me.ClientID & "_DropModCalcolo').value)+'"
                    UrlToCall &= "&modapplica='+ encodeURIComponent($('" & Me.ClientID & "_DropModApplica').value)+'"

                ' This mode adds no fields, so the window shows only the spacer and the confirm
                ' button. An unknown mode value behaves the same.
                Case "aggiungisconti"

            End Select

            ' Creo la riga vuota di separazione
            RowDati = New TableRow

            CellDati = New TableCell
            CellDati.Width = Unit.Percentage(100)
            CellDati.ColumnSpan = 2
            CellDati.Text = "&nbsp;"
            RowDati.Cells.Add(CellDati)

            ' Aggiungo la riga del documento
            TableDati.Rows.Add(RowDati)

            ' Creo la riga del bottone di conferma
            RowDati = New TableRow
            CellDati = New TableCell
            CellDati.ColumnSpan = 2
            CellDati.HorizontalAlign = HorizontalAlign.Right

            ButtonConferma = New HtmlControls.HtmlInputButton
            ButtonConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                ButtonConferma.Value = Language("conferma")
            Else
                ButtonConferma.Value = "Conferma"
            End If
            ' The key lists are deactivated before posting, as on window close. container2 is
            ' JavaScript-encoded because it sits inside a quoted literal. UrlToCall is not,
            ' because it deliberately contains live expressions.
            ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowmodificaprezziprodotto');" &
                                                      "DeActivateFunctionKeyList('toolwindowmodificaprezziprodotto');" &
                                                      "AjaxExecute('" & UrlToCall & "','" & System.Web.HttpUtility.JavaScriptStringEncode(If(Request("container2"), "")) & "','POST','windowmodificaprezziprodotto');")
            CellDati.Controls.Add(ButtonConferma)
            RowDati.Cells.Add(CellDati)

            ' Aggiungo la riga del documento
            TableDati.Rows.Add(RowDati)

            'Aggiungo le ultime righe di dati alla tabella centrale
            CellResult.Controls.Add(TableDati)

            'Aggiungo le righe della tabella centrale
            RowResult.Cells.Add(CellResult)

            'Aggiungo le righe della tabella alla tabella principale
            TableResult.Rows.Add(RowResult)

            'Aggiunta la tabella in window
            Window.Controls.Add(TableResult)

        Catch ex As Exception
            ' Controls are attached to the window only at the end of the method. Any failure above
            ' leaves the window without a table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

End Class
