' Handles the promotion actions of the sales-invoice control, for both saved invoices and the
' invoice transit area, and builds two pop-up windows. Action methods take their keys and values
' from the Request and call a FunzioniFattureVendita routine. They then navigate with an "ok_" or
' "er_" message key: VaiSchedaFattura for a saved invoice, VaiAreaTransitoRigheFattura for the
' transit area. The window builders add a WebWindow, its KeyboardManager instances and two empty
' DIV containers to Me.Controls. Every label is read from the Language dictionary, and the key
' itself is shown when no translation exists.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.Odbc
Imports ControlliGrafici
Imports PopUpRicerca
Imports SelezionaData
Imports System.Web.UI.HtmlControls

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        InserisciPromozione
    ' Input:       -
    ' Output:      -
    ' Descrizione: Inserimento nuova promozione
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub InserisciPromozione()

        ' The whole body is inside Try, so a bad Request value or a failed insert ends in the same
        ' path: the error is logged and the user returns to the invoice with
        ' "er_inseriscipromozione".
        Try
            Dim DistintaBaseMellalia As Boolean = False
            Dim ControllaProduzione As Boolean = False
            ' A flag is set only when the parameter key exists and its text parses as True. A
            ' value that Boolean.Parse rejects throws, and the promotion is not inserted.
            If ListaParametri.ContainsKey("DISTINTABASEELOS") = True AndAlso Boolean.Parse(ListaParametri("DISTINTABASEELOS")) = True Then
                DistintaBaseMellalia = True
            End If
            If ListaParametri.ContainsKey("CONTROLLAPRODUZIONE") = True AndAlso Boolean.Parse(ListaParametri("CONTROLLAPRODUZIONE")) = True Then
                ControllaProduzione = True
            End If

            ' Prelevo la quantita
            Dim Quantita As New Decimal(0)

            ' Quantity defaults to 0 when the field is missing or blank. Commas are turned into
            ' dots before parsing with FormatoDecimali, so "12,5" becomes "12.5". An input such as
            ' "1.234,5" becomes "1.234.5", which fails to parse and goes to the Catch.
            If If(Request("quantita"), "").Trim() <> "" Then
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim DataConsegnaRichiesta As Integer = 0
            ' The requested delivery date stays 0 unless Utility.IsDate accepts the trimmed field.
            ' When it is accepted, the raw value goes through CInt, so it must also be an integer
            ' string.
            If (Utility.IsDate(If(Request("dataconsegnarichiesta"), "").Trim())) Then
                DataConsegnaRichiesta = CInt(Request("dataconsegnarichiesta"))
            End If

            Dim Magazzino As String = ""
            ' An absent or blank warehouse field is passed on as an empty string.
            If If(Request("magazzino"), "").Trim() <> "" Then
                Magazzino = Request("magazzino")
            End If

            ' Both keys go through CInt. A missing key becomes "" and CInt("") throws, so the user
            ' gets the error redirect and nothing is inserted. A False return from the insert is
            ' turned into an exception so it follows that same path.
            If (FunzioniFattureVendita.InserisciPromozione(CInt(If(Request("chiavefattura"), "")), CInt(If(Request("chiavedettaglio"), "")), DistintaBaseMellalia, Quantita, DataConsegnaRichiesta, Magazzino) = False) Then
                Throw New Exception("er_InserisciPromozione")
            End If

            ' Reached only when the insert returned True.
            VaiSchedaFattura("ok_inseriscipromozione")

        Catch ex As Exception
            ' Errors are logged against the current user and do not propagate. The message key
            ' passed to the redirect is the only failure signal the page gets.
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_inseriscipromozione")
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        InserisciPromozioneInTransito
    ' Input:       -
    ' Output:      -
    ' Descrizione: Inserimento nuova promozione su area transito fattura vendita
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub InserisciPromozioneInTransito()
        ' The connection and the transaction are declared outside Try so that Catch and Finally
        ' can reach them. DBTrans stays Nothing if opening the connection fails.
        Dim DBData As New OdbcConnection
        Dim DBTrans As OdbcTransaction = Nothing

        Try

            ' Apro transazione
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            ' The holder lookup and the transit insert use the same connection and transaction, so
            ' either both take effect on Commit or neither does.
            DBTrans = DBData.BeginTransaction()

            ' Prelevo l'elemento
            Dim Elemento As PWKernel.FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, DBTrans, _
            Request("intestatario"), PWKernel.FunzioniElementi.ModalitaRecuperoindirizzi.Nessuno, False, True, False, False, False)
            ' An empty Codice means no holder was found for "intestatario". Throwing here rolls
            ' back before anything is written.
            If If(Elemento.Codice, "").Trim = "" Then
                Throw New Exception("er_PrelevaAnagraficaElementi")
            End If

            Dim ClienteFatturazione As String = Elemento.ClienteFatturazione
            ' When the holder has no separate billing customer, the holder's own code is used as
            ' the billing customer.
            If ClienteFatturazione = "" Then
                ClienteFatturazione = Elemento.Codice
            End If

            Dim Quantita As New Decimal(0)
            If If(Request("quantita"), "").Trim() <> "" Then
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If

            Dim DataConsegnaRichiesta As Integer = 0
            If (Utility.IsDate(If(Request("dataconsegnarichiesta"), "").Trim())) Then
                DataConsegnaRichiesta = CInt(Request("dataconsegnarichiesta"))
            End If

            ' Quantity and date are read with the same rules as InserisciPromozione. Causale and
            ' valuta become "" when missing, and the detail key must convert with CInt. A False
            ' return is raised as an exception so the transaction is rolled back.
            If (FunzioniFattureVendita.InserisciPromozioneInTransito(DBData, DBTrans, Elemento.Codice, ClienteFatturazione, If(Request("causale"), ""), If(Request("valuta"), ""), CInt(If(Request("chiavedettaglio"), "")), DataConsegnaRichiesta, Quantita) = False) Then
                Throw New Exception("er_InserisciPromozioneInTransito")
            End If

            ' Committo transazione
            DBTrans.Commit()

            ' Chiudo la connessione col DB aziendale
            DBData.Close()

            ' The redirect runs only after Commit and Close, so the transit rows it shows already
            ' contain the new promotion.
            VaiAreaTransitoRigheFattura("ok_inseriscipromozione")

        Catch ex As Exception
            ' Rollback happens only if BeginTransaction was reached. A failure in Open leaves
            ' DBTrans as Nothing.
            If Not DBTrans Is Nothing Then
                DBTrans.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_inseriscipromozione")
        Finally
            ' Closes the connection on every error path. The State check skips it when the success
            ' path has already closed it.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        SlegaPromozioneRiga
    ' Input:       -
    ' Output:      -
    ' Descrizione: Slega la promozione da una riga
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub SlegaPromozioneRiga()
        Try
            ' Both keys go through CInt. The row key "chiaveriga" is used only to make the logged
            ' message identify the row.
            If FunzioniFattureVendita.SlegaPromozione(CInt(Request("chiavefattura")), CInt(Request("chiavedettagliopromozione"))) = False Then
                Throw New Exception("er_SlegaPromozioneRiga_" + Request("chiaveriga"))
            End If
            VaiSchedaFattura("ok_slegapromozione")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_slegapromozione")
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        SlegaPromozioneRigaInTransito
    ' Input:       -
    ' Output:      -
    ' Descrizione: Slega la promozione da una riga area di transito
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub SlegaPromozioneRigaInTransito()

        Try
            ' In the transit area the row is found by the raw "intestatario" string plus the
            ' converted promotion detail key, not by an invoice key.
            If FunzioniFattureVendita.SlegaPromozioneInTransito(Request("intestatario"), CInt(Request("chiavedettagliopromozione"))) = False Then
                Throw New Exception("er_SlegaPromozioneRigaInTransito_" + Request("chiaveriga"))
            End If
            VaiAreaTransitoRigheFattura("ok_slegapromozione")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_slegapromozione")
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowElencoScaglioni
    ' Input:       -
    ' Output:      -
    ' Descrizione: Genera la window elenco scaglioni di una promozione	
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub GeneraWindowElencoScaglioni()

        Try
            ' The window is attached to the client container named by "container3". Its 700x200
            ' size is sized to hold the 600-wide scroll table built below.
            Dim Window As New WebWindow.WebWindow(Login, "windowelencoscaglioni", True, Request("container3"))
            Window.Width = 700
            Window.Height = 200
            If Language.ContainsKey("elencoscaglioni") Then
                Window.Title = Language("elencoscaglioni")
            Else
                Window.Title = "elencoscaglioni"
            End If
            GeneraWindowElencoScaglioni_Tabella(Window)

            ' Closing the window runs client script that turns off both key lists registered for
            ' this window and its toolbar.
            Window.OnCloseWindow = "DeActivateActionKeyList('windowelencoscaglioni');DeActivateFunctionKeyList('toolwindowelencoscaglioni');"

            Me.Controls.Add(Window)

            ' The toolbar KeyboardManager gets a Nothing function-key list, so only its id
            ' "toolwindowelencoscaglioni" is registered. The close script refers to that id.
            Dim KeyboardToolWindowElencoScaglioni As New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListFunction), "toolwindowelencoscaglioni")
            Me.Controls.Add(KeyboardToolWindowElencoScaglioni)

            ' Two empty DIVs with fixed ids Container4 and Container5 are added after the window.
            ' GeneraWindowFattCentr adds the same pair.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)


        Catch ex As Exception
            ' Failures are only logged. No redirect happens, so the page renders with whatever
            ' controls were added before the error.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowElencoScaglioni_Tabella
    ' Input:       finestra
    ' Output:      -
    ' Descrizione: Crea la tabella dentro la finestra elenco scaglioni
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub GeneraWindowElencoScaglioni_Tabella(ByRef Window As WebWindow.WebWindow)
        ' This connection has no transaction because the tier list only reads data. The Finally
        ' block closes it on every path.
        Dim DBData As New OdbcConnection

        Try
            ' Apro la connessione DB
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()

            ' The ScrollTable is added to the window first, and its Header and Body are assigned
            ' afterwards.
            Dim TabellaDati As New ScrollTable(Login, Me.ClientID, "containerelencoscaglioni", 100, True, 600, True, True)
            Window.Controls.Add(TabellaDati)
            TabellaDati.Header = GeneraWindowElencoScaglioni_Tabella_Header()
            ' Body is built while the connection is open, because tier and gift-product lookups
            ' read through it. Both helper builders log and return Nothing on error, so Header or
            ' Body can end up Nothing.
            TabellaDati.Body = GeneraWindowElencoScaglioni_Tabella_Dati(DBData)

            ' Chiudo la connessione col DB aziendale
            DBData.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' Chiudo la connessione col DB aziendale
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowElencoScaglioni_Tabella_Header
    ' Input:       -
    ' Output:      tabella intestazione
    ' Descrizione: Crea la tabella dentro la finestra elenco scaglioni
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GeneraWindowElencoScaglioni_Tabella_Header() As Table
        ' The header is a single row of three cells. Their widths of 20%, 40% and 40% match the
        ' data cells so the columns line up.
        Try
            Dim LabelHeader As New Label
            Dim CellaHeader As New TableCell
            Dim TabellaHeader As New Table
            TabellaHeader.CssClass = "HeaderTable"
            TabellaHeader.Width = Unit.Percentage(100)

            Dim RigaIntestazione As New TableRow
            RigaIntestazione.CssClass = "HeaderRow"

            Dim CellaIntestazione As TableHeaderCell

            CellaIntestazione = New TableHeaderCell
            CellaIntestazione.Width = Unit.Percentage(20)
            CellaIntestazione.VerticalAlign = VerticalAlign.Middle
            ' Each caption uses the translated text when the key exists in Language and otherwise
            ' shows the bare key, for example "qtamin".
            If Language.ContainsKey("qtamin") = True Then
                CellaIntestazione.Text = Language("qtamin")
            Else
                CellaIntestazione.Text = "qtamin"
            End If
            RigaIntestazione.Cells.Add(CellaIntestazione)

            CellaIntestazione = New TableHeaderCell
            CellaIntestazione.Width = Unit.Percentage(40)
            CellaIntestazione.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("sconti") = True Then
                CellaIntestazione.Text = Language("sconti")
            Else
                CellaIntestazione.Text = "sconti"
            End If
            RigaIntestazione.Cells.Add(CellaIntestazione)

            CellaIntestazione = New TableHeaderCell
            CellaIntestazione.Width = Unit.Percentage(40)
            CellaIntestazione.VerticalAlign = VerticalAlign.Middle
            If Language.ContainsKey("omaggi") = True Then
                CellaIntestazione.Text = Language("omaggi")
            Else
                CellaIntestazione.Text = "omaggi"
            End If
            RigaIntestazione.Cells.Add(CellaIntestazione)

            TabellaHeader.Rows.Add(RigaIntestazione)
            Return TabellaHeader

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' On error the caller gets Nothing instead of a partial header.
            Return Nothing
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowElencoScaglioni_Tabella_Dati
    ' Input:       connessione DB
    ' Output:      tabella dati
    ' Descrizione: Crea la tabella dei dati dentro la finestra elenco scaglioni
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Function GeneraWindowElencoScaglioni_Tabella_Dati(ByRef DBData As OdbcConnection) As Table

        Try
            Dim ProdottoOmaggio As New PWKernel.FunzioniProdotti.Prodotto
            Dim DescrizioneProdotto As String = ""
            Dim RigaDati As New TableRow
            Dim CellaDati As New TableCell
            Dim TabellaDati As New Table
            TabellaDati.CssClass = "CoolGridSmall"
            TabellaDati.Width = Unit.Percentage(100)
            TabellaDati.CellSpacing = 0
            TabellaDati.CellPadding = 2

            ' Tiers are read for the promotion detail key "chiavedettaglio". Each tier produces
            ' one row with three cells: quantity, discounts text and gift products. An empty list
            ' gives a table with no rows.
            Dim ListaScaglioni As ArrayList = FunzioniCampagnePromozionali.RecuperaScaglioniDettaglioCampagna(DBData, CInt(Request("chiavedettaglio")))
            For Each Scaglione As PWKernel.FunzioniCampagnePromozionali.DettaglioCampagna In ListaScaglioni

                RigaDati = New TableRow
                CellaDati = New TableCell
                CellaDati.HorizontalAlign = HorizontalAlign.Right
                CellaDati.Width = Unit.Percentage(20)
                ' The minimum quantity is right-aligned and uses NumeroDecimaliQuantita decimals.
                ' With 2, the format string is "N2".
                CellaDati.Text = Scaglione.QuantitaScaglione.ToString("N" & NumeroDecimaliQuantita)
                RigaDati.Cells.Add(CellaDati)

                CellaDati = New TableCell
                CellaDati.Width = Unit.Percentage(40)
                CellaDati.CssClass = "textTruncate"
                Dim sconti As String = ""
                ' A unit price line is added only when the price is non-zero, for example
                ' "nuovoprezzoprodotto: 12.50<BR>" when 2 value decimals are used.
                If Scaglione.PrezzoUnitario <> 0 Then
                    If Language.ContainsKey("nuovoprezzoprodotto") Then
                        sconti = Language("nuovoprezzoprodotto")
                    Else
                        sconti = "nuovoprezzoprodotto"
                    End If
                    sconti += ": " & Scaglione.PrezzoUnitario.ToString("N" & NumeroDecimaliValori)
                    sconti += "<BR>"
                End If
                ' The discount segment appears only when at least one of the nine discounts is
                ' non-zero. It starts with the action label, and the label is omitted for actions
                ' other than Sostituisci and Aggiungi.
                If Scaglione.Sconto1 <> 0 OrElse Scaglione.Sconto2 <> 0 OrElse Scaglione.Sconto3 <> 0 OrElse Scaglione.Sconto4 <> 0 OrElse Scaglione.Sconto5 <> 0 OrElse Scaglione.Sconto6 <> 0 OrElse Scaglione.Sconto7 <> 0 OrElse Scaglione.Sconto8 <> 0 OrElse Scaglione.Sconto9 <> 0 Then
                    If Scaglione.AzioneSconti = PWKernel.FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.Sostituisci Then
                        If Language.ContainsKey("sostituiscisconti") Then
                            sconti += Language("sostituiscisconti")
                        Else
                            sconti += "sostituiscisconti"
                        End If
                    ElseIf Scaglione.AzioneSconti = PWKernel.FunzioniCampagnePromozionali.AzionePerPrezzoDettaglioCampagna.Aggiungi Then
                        If Language.ContainsKey("aggiungisconti") Then
                            sconti += Language("aggiungisconti")
                        Else
                            sconti += "aggiungisconti"
                        End If
                    End If
                    ' Each non-zero discount adds " scN value". For example, action Aggiungi with
                    ' Sconto1=10 and Sconto3=5 at 2 decimals gives "aggiungisconti sc1 10.00 sc3
                    ' 5.00<BR>". Zero discounts are left out.
                    If Scaglione.Sconto1 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc1") Then
                            sconti += Language("sc1")
                        Else
                            sconti += "sc1"
                        End If
                        sconti += " " & Scaglione.Sconto1.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto2 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc2") Then
                            sconti += Language("sc2")
                        Else
                            sconti += "sc2"
                        End If
                        sconti += " " & Scaglione.Sconto2.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto3 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc3") Then
                            sconti += Language("sc3")
                        Else
                            sconti += "sc3"
                        End If
                        sconti += " " & Scaglione.Sconto3.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto4 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc4") Then
                            sconti += Language("sc4")
                        Else
                            sconti += "sc4"
                        End If
                        sconti += " " & Scaglione.Sconto4.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto5 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc5") Then
                            sconti += Language("sc5")
                        Else
                            sconti += "sc5"
                        End If
                        sconti += " " & Scaglione.Sconto5.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto6 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc6") Then
                            sconti += Language("sc6")
                        Else
                            sconti += "sc6"
                        End If
                        sconti += " " & Scaglione.Sconto6.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto7 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc7") Then
                            sconti += Language("sc7")
                        Else
                            sconti += "sc7"
                        End If
                        sconti += " " & Scaglione.Sconto7.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto8 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc8") Then
                            sconti += Language("sc8")
                        Else
                            sconti += "sc8"
                        End If
                        sconti += " " & Scaglione.Sconto8.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.Sconto9 <> 0 Then
                        sconti += " "
                        If Language.ContainsKey("sc9") Then
                            sconti += Language("sc9")
                        Else
                            sconti += "sc9"
                        End If
                        sconti += " " & Scaglione.Sconto9.ToString("N" & NumeroDecimaliSconti)
                    End If
                    sconti += "<BR>"
                End If
                ' Commissions are tested with > 0 rather than <> 0, so only positive agent, area
                ' and shop commissions are listed. They use the discount decimal count.
                If Scaglione.ProvvigioneAgente > 0 OrElse Scaglione.ProvvigioneCapozona > 0 OrElse Scaglione.ProvvigioneNegozio > 0 Then
                    If Scaglione.ProvvigioneAgente > 0 Then
                        sconti += " pr.age. " & Scaglione.ProvvigioneAgente.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.ProvvigioneCapozona > 0 Then
                        sconti += " pr.cap. " & Scaglione.ProvvigioneCapozona.ToString("N" & NumeroDecimaliSconti)
                    End If
                    If Scaglione.ProvvigioneNegozio > 0 Then
                        sconti += " pr.neg. " & Scaglione.ProvvigioneNegozio.ToString("N" & NumeroDecimaliSconti)
                    End If
                    sconti += "<BR>"
                End If

                ' Only the last "<BR>" is stripped, which is 4 characters. Inner separators stay.
                ' A tier with no price, discount or commission gives an empty cell.
                If sconti.EndsWith("<BR>") Then
                    sconti = sconti.Remove(sconti.Length - 4, 4)
                End If
                CellaDati.Text = sconti
                ' The tooltip gets the same string, including any inner "<BR>" separators.
                CellaDati.ToolTip = sconti

                RigaDati.Cells.Add(CellaDati)

                CellaDati = New TableCell
                CellaDati.Width = Unit.Percentage(40)
                CellaDati.CssClass = "textTruncate"

                ' Gift entries with a blank product code are skipped. Each other entry triggers a
                ' product lookup on the open connection.
                For Each ProdottoOmaggieDaInserire As PWKernel.FunzioniCampagnePromozionali.GadgetInOmaggioDettaglioCampagna In Scaglione.ListaGadgetInOmaggio
                    If ProdottoOmaggieDaInserire.CodiceProdotto.Trim <> "" Then
                        ' Prelevo i dati del prodotto omaggio
                        ProdottoOmaggio = FunzioniProdotti.PrelevaProdotto(DBData, ProdottoOmaggieDaInserire.CodiceProdotto, False, False)
                        ' An unknown gift product throws. The outer Catch then returns Nothing for
                        ' the whole body, not just for this row.
                        If ProdottoOmaggio.Codice = "" Then
                            Throw New Exception("er_PrelevaProdotto_" + ProdottoOmaggieDaInserire.CodiceProdotto)
                        End If

                        ' Preparo stringa di codice prodotto
                        DescrizioneProdotto = ProdottoOmaggieDaInserire.Quantita.ToString("N" & NumeroDecimaliQuantita) + " x " + ProdottoOmaggio.Codice + " - " + ProdottoOmaggio.Descrizione
                        ' Each gift reads "quantity x code - description". It is followed by
                        ' "<br/>" in Text and a newline in ToolTip, and the checks are always true
                        ' once text has been appended.
                        CellaDati.Text += DescrizioneProdotto
                        CellaDati.ToolTip += DescrizioneProdotto
                        If CellaDati.Text <> "" Then
                            CellaDati.Text += "<br/>"
                        End If
                        If CellaDati.ToolTip <> "" Then
                            CellaDati.ToolTip += Environment.NewLine
                        End If
                    End If
                Next
                RigaDati.Cells.Add(CellaDati)

                TabellaDati.Rows.Add(RigaDati)

            Next

            Return TabellaDati
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Any failure while reading tiers or products discards every row built so far.
            Return Nothing
        End Try
    End Function

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        EliminaRigheOrdineDaPromozione
    ' Input:       -
    ' Output:      -
    ' Descrizione: Elimina ordine cliente o offerta cliente da promozione
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub EliminaRigheOrdineDaPromozione()

        Try
            ' Both keys go through CInt, and a missing key ends in the error redirect. The message
            ' key "eliminarigaofferta" is shared with the transit-area version.
            If (FunzioniFattureVendita.EliminaRigheFatturaDaPromozione(CInt(Request("chiavefattura")), CInt(Request("chiavedettagliopromozione")), True) = False) Then
                Throw New Exception("er_EliminaRigheFatturaDaPromozione")
            End If
            VaiSchedaFattura("ok_eliminarigaofferta")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiSchedaFattura("er_eliminarigaofferta")
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        EliminaRigheOrdineInTransitoDaPromozione
    ' Input:       -
    ' Output:      -
    ' Descrizione: Elimina ordine cliente o offerta cliente in transito da promozione
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub EliminaRigheOrdineInTransitoDaPromozione()

        Try
            ' In the transit area the rows are identified by the raw holder and reason strings
            ' together with the converted promotion detail key.
            If (FunzioniFattureVendita.EliminaRigheFatturaInTransitoDaPromozione(Request("intestatario"), Request("causale"), CInt(Request("chiavedettagliopromozione"))) = False) Then
                Throw New Exception("er_EliminaRigheFatturaInTransitoDaPromozione")
            End If
            VaiAreaTransitoRigheFattura("ok_eliminarigaofferta")

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            VaiAreaTransitoRigheFattura("er_eliminarigaofferta")
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowFattCentr
    ' Input:       -
    ' Output:      -
    ' Descrizione: Genera la windos fattura centralizzata	
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub GeneraWindowFattCentr()

        Try
            ' The window is attached to the client container named by "container2". It is sized
            ' 450x370.
            Dim Window As New WebWindow.WebWindow(Login, "windowfattcentr", True, Request("container2"))

            If Language.ContainsKey("fatturazionecentralizzata") = True Then
                Window.Title = Language("fatturazionecentralizzata")
            Else
                Window.Title = "fatturazionecentralizzata"
            End If

            Window.Width = 450
            Window.Height = 370

            ' The window content is built before the window is added to Me.Controls.
            GeneraWindowFattCentr_Tabella(Window)

            Window.OnCloseWindow = "DeActivateActionKeyList('windowfattcentr');DeActivateFunctionKeyList('toolwindowfattcentr');"
            Me.Controls.Add(Window)

            Dim KeyWindowFattCentr As New KeyboardManager.KeyboardButtonsListAction
            ' Enter in this window is mapped to the client id of this control's "_ButtonConferma".
            ' That button's id must keep this suffix.
            KeyWindowFattCentr.EnterKey = Me.ClientID + "_ButtonConferma"
            Dim KeyboardWindowFattCentr As New KeyboardManager(Login, KeyWindowFattCentr, "windowfattcentr")
            Me.Controls.Add(KeyboardWindowFattCentr)

            ' As with the tier window, the toolbar manager has no function-key list and only
            ' registers its id for the close script.
            Dim KeyboardToolWindowFattCentr As New KeyboardManager(Login, CType(Nothing, KeyboardManager.KeyboardButtonsListFunction), "toolwindowfattcentr")
            Me.Controls.Add(KeyboardToolWindowFattCentr)

            ' Same pair of empty DIVs as in GeneraWindowElencoScaglioni, with the same fixed ids.
            Dim Container4 As New HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Nome:        GeneraWindowFattCentr_Tabella_Intestazione
    ' Input:       finestra
    ' Output:      -
    ' Descrizione: Crea la intestazione dentro la finestra fattura centralizzata	
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub GeneraWindowFattCentr_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)

        Try

            ' The header is a one-row table added straight into the window. It has a 60-pixel cell
            ' holding a DIV with the "IconDiv FattureVendita" classes, then a cell with the
            ' translated heading.
            Dim Table As New Table
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Dim Row As New TableRow
            Dim Cell As New TableCell
            Cell.Width = Unit.Pixel(60)
            Dim Icon As New HtmlGenericControl("DIV")
            Icon.Attributes.Add("Class", "IconDiv FattureVendita")
            Cell.Controls.Add(Icon)
            Row.Cells.Add(Cell)

            Cell = New TableCell
            ' Falls back to the bare key when Language has no translation.
            If Language.ContainsKey("intestazionefattcentr") Then
                Cell.Text = Language("intestazionefattcentr")
            Else
                Cell.Text = "intestazionefattcentr"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
            Window.Controls.Add(Table)


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

End Class
