' Builds the detail window for one simulated production-load row, chosen by the "chiavecarico"
' request value. It shows an icon header, a summary of the load and of its production order, and,
' for typed rows, a toolbar with one action panel per button. The main method opens an ODBC
' connection, loads the load row and then its order, and throws if either key is not positive.
' Each button's client script sets CSS classes and shows or hides panels by IDs prefixed with this
' control's ClientID, so every ID set here must match the IDs of the panel tables the helper
' methods build. Errors are logged with the current user and not rethrown.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel.FunzioniCommenti
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniProgrammazioneProdotti
Imports PWKernel.FunzioniSequenzeFasiCicli
Imports TelnoVan.TelnoVan
Imports WebWindow.WebWindow


Partial Public Class ProgrammazioneProduzione
    Inherits System.Web.UI.UserControl

#Region "Dichiarazione Variabili"

#End Region

#Region "Funzioni Tabelle"

    '---------------------------Funzione che popola il box del simulatore carico produzione
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella(ByRef Window As WebWindow.WebWindow)

        ' Declared outside the Try so the Finally block can still close it when any step inside
        ' throws.
        Dim cn As New OdbcConnection
        Try

            ' The header is added before any database access, so it is the only visible content
            ' when the load or order cannot be read.
            GeneraWindowCaricoProduzioneSimulato_Tabella_Intestazione(Window)

            cn.ConnectionString = Login.DBAziendaString
            cn.Open()

            ' The load key comes straight from the request. A missing or unknown key yields a
            ' non-positive Chiave, and the throw jumps to the Catch, so the summary table is never
            ' attached to the window.
            Dim caricoproduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione = FunzioniOrdiniProduzione.RecuperaCaricoProduzioneSimulato(cn, Request("chiavecarico"))
            If caricoproduzione.Chiave <= 0 Then
                Throw New Exception("er_CaricoProduzione")
            End If

            ' The order is looked up by the load's ChiaveOrdine on the same open connection. A
            ' load whose order no longer exists stops rendering the same way as a missing load.
            Dim ordineproduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(cn, caricoproduzione.ChiaveOrdine, False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.PiuRecente)
            If ordineproduzione.Chiave <= 0 Then
                Throw New Exception("er_OrdineProd")
            End If

            ' Outer layout: each section is one row holding a single PadCell, and each PadCell
            ' holds its own full-width WhiteTable. Here that is the summary first and the action
            ' toolbar second.
            Dim Table As New WebControls.Table
            Table.CssClass = "PadTable"
            Table.Width = Unit.Percentage(100)

            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing

            Dim Label As WebControls.Label = Nothing
            Dim Button As HtmlControls.HtmlInputButton = Nothing
            Dim Script As String = Nothing

            Dim Table2 As WebControls.Table = Nothing
            Dim Row2 As WebControls.TableRow = Nothing
            Dim Cell2 As WebControls.TableCell = Nothing

            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.CssClass = "PadCell"

            Table2 = New WebControls.Table
            Table2.CssClass = "WhiteTable"
            Table2.Width = Unit.Percentage(100)
            Table2.CellPadding = 1
            Table2.CellSpacing = 0

            ' The inner grid has four logical columns as label (15%) and value (35%) pairs. The
            ' caption spans two of them, so the date label and value fill the other two.
            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            Cell2.ColumnSpan = 2
            ' The caption depends on TipoRiga. Every label in this file uses the Language
            ' dictionary and falls back to the raw key when no translation exists. If TipoRiga
            ' matches none of the three values tested, the caption cell stays empty.
            If caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.ProduzioneEffettiva Then
                If Language.ContainsKey("produzioneeffettiva") Then
                    Cell2.Text = Language.Item("produzioneeffettiva")
                Else
                    Cell2.Text = "produzioneeffettiva"
                End If
            ElseIf caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoProgrammato Then
                If Language.ContainsKey("caricoprogrammato") Then
                    Cell2.Text = Language.Item("caricoprogrammato")
                Else
                    Cell2.Text = "caricoprogrammato"
                End If
            ElseIf caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoPrevistoOrdine Then
                If Language.ContainsKey("caricoprevisto") Then
                    Cell2.Text = Language.Item("caricoprevisto")
                Else
                    Cell2.Text = "caricoprevisto"
                End If
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(15)
            If Language.ContainsKey("data") Then
                Cell2.Text = Language.Item("data")
            Else
                Cell2.Text = "data"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(35)
            ' Data is stored as a yyyyMMdd string and shown as dd/MM/yyyy. Any other stored format
            ' makes ParseExact throw, which drops the whole summary through the outer Catch.
            Cell2.Text = DateTime.ParseExact(caricoproduzione.Data, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(15)
            If Language.ContainsKey("totore") Then
                Cell2.Text = Language.Item("totore")
            Else
                Cell2.Text = "totore"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(35)
            ' TempoTotale is a decimal number of hours. For 2.75, TotalHours is 2.75 and is
            ' truncated to 2, and Minutes is 45, giving "2h 45m". TotalHours is used instead of
            ' Hours so that 26.5 shows as "26h 30m" and not "2h 30m".
            Cell2.Text = Math.Truncate(TimeSpan.FromHours(caricoproduzione.TempoTotale).TotalHours) & "h " & TimeSpan.FromHours(caricoproduzione.TempoTotale).Minutes & "m" & Environment.NewLine
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(15)
            If Language.ContainsKey("quantita") Then
                Cell2.Text = Language.Item("quantita")
            Else
                Cell2.Text = "quantita"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.Width = Unit.Percentage(35)
            ' The quantity is rounded to no decimals with group separators from the current
            ' culture, after the order's unit of measure.
            Cell2.Text = ordineproduzione.UnitaMisura & " " & caricoproduzione.Quantita.ToString("N0")
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            ' Empty spacer row across all four columns, separating the load figures from the order
            ' references.
            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            Cell2.ColumnSpan = 4
            Cell2.Text = "&nbsp;"
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            If Language.ContainsKey("ordine") Then
                Cell2.Text = Language.Item("ordine")
            Else
                Cell2.Text = "ordine"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.ColumnSpan = 2
            Label = New WebControls.Label
            ' The order number and date are shown as stored, without the date reformatting used
            ' for the load dates.
            Label.Text = "n° " & ordineproduzione.NumeroOrdine & " dt. " & ordineproduzione.DataOrdine
            Label.Text &= " "
            Cell2.Controls.Add(Label)
            Button = New HtmlControls.HtmlInputButton
            Button.Attributes.Add("class", "ButtonInfo")
            If Language.ContainsKey("visualizzaordine") Then
                Button.Attributes.Add("title", Language.Item("visualizzaordine"))
            Else
                Button.Attributes.Add("title", "visualizzaordine")
            End If
            ' Query string that opens the order on its details tab. Utility.CreaScriptCambioTab
            ' turns it, with modalitascheda=visualizza, into the button's click handler.
            Script = "app=GestioneOrdiniProduzione"
            Script &= "&page=6"
            Script &= "&chiaveordine=" & ordineproduzione.Chiave
            Script &= "&tab=dettagli"
            Button.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Script & "&modalitascheda=visualizza", ""))
            Cell2.Controls.Add(Button)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            If Language.ContainsKey("prodotto") Then
                Cell2.Text = Language.Item("prodotto")
            Else
                Cell2.Text = "prodotto"
            End If
            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.ColumnSpan = 2
            Label = New WebControls.Label
            ' The product description comes from Utility.GetCodeValue on the same connection, with
            ' table an_prod, key column CODICE and value column DESCRIZIONE.
            Label.Text = ordineproduzione.CodiceProdotto & " - " & Utility.GetCodeValue(cn, "an_prod", ordineproduzione.CodiceProdotto, "CODICE", "DESCRIZIONE", True, Nothing, "", -1) & ""
            Label.Text &= " "
            Cell2.Controls.Add(Label)
            Button = New HtmlControls.HtmlInputButton
            Button.Attributes.Add("class", "ButtonInfo")
            If Language.ContainsKey("visualizzaprodotto") Then
                Button.Attributes.Add("title", Language.Item("visualizzaprodotto"))
            Else
                Button.Attributes.Add("title", "visualizzaprodotto")
            End If
            ' Same pattern as the order button, but it opens the product page keyed by the product
            ' code.
            Script = "app=GestioneProdotti"
            Script &= "&page=3"
            Script &= "&codice=" & ordineproduzione.CodiceProdotto
            Button.Attributes.Add("onclick", Utility.CreaScriptCambioTab("default.aspx?" & Script & "&modalitascheda=visualizza", ""))
            Cell2.Controls.Add(Button)
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Row2 = New WebControls.TableRow
            Cell2 = New WebControls.TableCell
            Cell2.CssClass = "BlueCell"
            Cell2.ColumnSpan = 2
            ' Rows previewed from the order are labelled as phase dates, and all other rows as
            ' dates programmed on the order. This caption choice is independent of which dates are
            ' printed below.
            If caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoPrevistoOrdine Then
                If Language.ContainsKey("dateprevistesullafase") Then
                    Cell2.Text = Language.Item("dateprevistesullafase")
                Else
                    Cell2.Text = "dateprevistesullafase"
                End If
            Else
                If Language.ContainsKey("dataprogrammatesuordine") Then
                    Cell2.Text = Language.Item("dataprogrammatesuordine")
                Else
                    Cell2.Text = "dataprogrammatesuordine"
                End If
            End If

            Row2.Cells.Add(Cell2)
            Cell2 = New WebControls.TableCell
            Cell2.ColumnSpan = 2
            If Language.ContainsKey("inizio") Then
                Cell2.Text = " " & Language.Item("inizio") & " "
            Else
                Cell2.Text = " inizio "
            End If
            ' The dates come from ChiaveProgramma, not from TipoRiga. With no programme (0), the
            ' phase start and end are shown. Otherwise the programme start and end are shown, each
            ' parsed from yyyyMMdd like the load date.
            If caricoproduzione.ChiaveProgramma = 0 Then
                Cell2.Text &= DateTime.ParseExact(caricoproduzione.DataInizioFase, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                Cell2.Text &= DateTime.ParseExact(caricoproduzione.DataInizioProgr, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If
            If Language.ContainsKey("fine") Then
                Cell2.Text &= " " & Language.Item("fine") & " "
            Else
                Cell2.Text &= " fine "
            End If
            If caricoproduzione.ChiaveProgramma = 0 Then
                Cell2.Text &= DateTime.ParseExact(caricoproduzione.DataFineFase, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            Else
                Cell2.Text &= DateTime.ParseExact(caricoproduzione.DataFineProgr, "yyyyMMdd", New System.Globalization.DateTimeFormatInfo()).ToString("dd/MM/yyyy")
            End If
            Row2.Cells.Add(Cell2)
            Table2.Rows.Add(Row2)

            Cell.Controls.Add(Table2)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

#Region "Funzioni Bottoni"

            'AGGIUNGO LA SEZIONE RELATIVA AI BOTTONI PER FARE LA PROGRAMMAZIONE
            If CInt(caricoproduzione.TipoRiga) <> 0 Then

                ' The toolbar is built only when TipoRiga is non-zero. IsSpostaCarico controls
                ' whether the move button and its panel exist. It is true for loads previewed from
                ' the order, and for programmed loads whose programme is Chiuso or Completo. A
                ' programmed load with ChiaveProgramma 0 gets no move option.
                Dim IsSpostaCarico As Boolean = False
                If caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoProgrammato AndAlso caricoproduzione.ChiaveProgramma > 0 Then
                    ' The programme is fetched without the open connection, so this lookup does
                    ' not depend on cn.
                    Dim programmaproduzione As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzione(caricoproduzione.ChiaveProgramma)
                    If programmaproduzione.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Chiuso OrElse programmaproduzione.StatoProgramma = PWKernel.FunzioniOrdiniProduzione.StatoOrdineProduzione.Completo Then
                        IsSpostaCarico = True
                    End If
                Else
                    If caricoproduzione.TipoRiga = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoPrevistoOrdine Then
                        IsSpostaCarico = True
                    End If
                End If

                ' Second section of the outer table: a centred row of buttons, a spacer row, then
                ' the action panels added to the same cell.
                Row = New WebControls.TableRow
                Cell = New WebControls.TableCell
                Cell.CssClass = "PadCell"

                Table2 = New WebControls.Table
                Table2.CssClass = "WhiteTable"
                Table2.Width = Unit.Percentage(100)
                Table2.CellPadding = 1
                Table2.CellSpacing = 0

                Row2 = New WebControls.TableRow
                Cell2 = New WebControls.TableCell
                Cell2.ColumnSpan = 4
                Cell2.HorizontalAlign = HorizontalAlign.Center
                Button = New HtmlControls.HtmlInputButton
                ' Only the button's ID is set. The scripts assume the rendered id is ClientID, an
                ' underscore and this ID, which is how the panel and button lookups below find the
                ' elements.
                Button.ID = "ButtonRiproporCarico"
                ' When the request carries confermato=ricalcoladatafine, the window reopens with
                ' the change-plant button active. The resize button starts gray to match, and the
                ' resize panel is hidden in its builder.
                If Request("confermato") = "ricalcoladatafine" Then
                    Button.Attributes.Add("class", "ButtonGray")
                Else
                    Button.Attributes.Add("class", "ButtonGreen")
                End If
                If Language.ContainsKey("riproporziona") Then
                    Button.Value = Language.Item("riproporziona")
                Else
                    Button.Value = "riproporziona"
                End If
                ' Each button's script follows one pattern. It sets its own button to its active
                ' colour and the others to gray, shows its own panel and hides the rest. The move
                ' button and panel are touched only when IsSpostaCarico, because otherwise those
                ' elements are not rendered. Resize uses green.
                Script = "$('" & ClientID & "_ButtonProgrammaCarico').className='ButtonGray';"
                Script &= "$('" & ClientID & "_ButtonDividiCarico').className='ButtonGray';"
                Script &= "$('" & ClientID & "_ButtonCambiaImpianto').className='ButtonGray';"
                Script &= "$('" & ClientID & "_TableProgrammaCarico').hide();$('" & ClientID & "_TableCambiaImpianto').hide();$('" & ClientID & "_TableDividiCarico').hide();"
                If IsSpostaCarico Then
                    Script &= "$('" & ClientID & "_ButtonSpostaCarico').className='ButtonGray';$('" & ClientID & "_TableSpostaCarico').hide();"
                End If
                Script &= "$('" & ClientID & "_ButtonRiproporCarico').className='ButtonGreen';$('" & ClientID & "_TableRiproporCarico').show();"
                Button.Attributes.Add("onclick", Script)
                Cell2.Controls.Add(Button)
                Label = New WebControls.Label
                Label.Width = Unit.Pixel(30)
                Label.Text = "&nbsp;"
                Cell2.Controls.Add(Label)

                Button = New HtmlControls.HtmlInputButton
                Button.ID = "ButtonProgrammaCarico"
                Button.Attributes.Add("class", "ButtonGray")
                ' The label flips with the row type: previewed loads offer to program the load,
                ' and already typed or programmed rows offer to unprogram it. The click script is
                ' the same either way.
                If CInt(caricoproduzione.TipoRiga) = PWKernel.FunzioniOrdiniProduzione.TipoRigaCaricoProduzione.CaricoPrevistoOrdine Then
                    If Language.ContainsKey("programmacarico") Then
                        Button.Value = Language.Item("programmacarico")
                    Else
                        Button.Value = "programmacarico"
                    End If
                Else
                    If Language.ContainsKey("sprogrammacarico") Then
                        Button.Value = Language.Item("sprogrammacarico")
                    Else
                        Button.Value = "sprogrammacarico"
                    End If
                End If
                ' The program/unprogram action uses ButtonBlue as its active colour and shows
                ' TableProgrammaCarico.
                Script = "$('" & ClientID & "_ButtonProgrammaCarico').className='ButtonBlue';"
                Script &= "$('" & ClientID & "_ButtonDividiCarico').className='ButtonGray';"
                Script &= "$('" & ClientID & "_ButtonCambiaImpianto').className='ButtonGray';"
                Script &= "$('" & ClientID & "_TableProgrammaCarico').show();$('" & ClientID & "_TableCambiaImpianto').hide();$('" & ClientID & "_TableDividiCarico').hide();"
                If IsSpostaCarico Then
                    Script &= "$('" & ClientID & "_ButtonSpostaCarico').className='ButtonGray';$('" & ClientID & "_TableSpostaCarico').hide();"
                End If
                Script &= "$('" & ClientID & "_ButtonRiproporCarico').className='ButtonGray';$('" & ClientID & "_TableRiproporCarico').hide();"
                Button.Attributes.Add("onclick", Script)
                Cell2.Controls.Add(Button)
                Label = New WebControls.Label
                Label.Width = Unit.Pixel(30)
                Label.Text = "&nbsp;"
                Cell2.Controls.Add(Label)

                Button = New HtmlControls.HtmlInputButton
                Button.ID = "ButtonDividiCarico"
                Button.Attributes.Add("class", "ButtonGray")
                If Language.ContainsKey("dividicarico") Then
                    Button.Value = Language.Item("dividicarico")
                Else
                    Button.Value = "dividicarico"
                End If
                Script = "$('" & ClientID & "_ButtonProgrammaCarico').className='ButtonGray';"
                ' The split action is highlighted in orange and shows TableDividiCarico.
                Script &= "$('" & ClientID & "_ButtonDividiCarico').className='ButtonOrange';"
                Script &= "$('" & ClientID & "_ButtonCambiaImpianto').className='ButtonGray';"
                Script &= "$('" & ClientID & "_TableProgrammaCarico').hide();$('" & ClientID & "_TableCambiaImpianto').hide();$('" & ClientID & "_TableDividiCarico').show();"
                If IsSpostaCarico Then
                    Script &= "$('" & ClientID & "_ButtonSpostaCarico').className='ButtonGray';$('" & ClientID & "_TableSpostaCarico').hide();"
                End If
                Script &= "$('" & ClientID & "_ButtonRiproporCarico').className='ButtonGray';$('" & ClientID & "_TableRiproporCarico').hide();"
                Button.Attributes.Add("onclick", Script)
                Cell2.Controls.Add(Button)
                Label = New WebControls.Label
                Label.Width = Unit.Pixel(30)
                Label.Text = "&nbsp;"
                Cell2.Controls.Add(Label)

                Button = New HtmlControls.HtmlInputButton
                Button.ID = "ButtonCambiaImpianto"
                ' This is the mirror of the resize button's initial class. Only one of the two
                ' starts coloured, depending on the confermato request value.
                If Request("confermato") = "ricalcoladatafine" Then
                    Button.Attributes.Add("class", "ButtonGreen")
                Else
                    Button.Attributes.Add("class", "ButtonGray")
                End If
                If Language.ContainsKey("cambiaimpianto") Then
                    Button.Value = Language.Item("cambiaimpianto")
                Else
                    Button.Value = "cambiaimpianto"
                End If
                Script = "$('" & ClientID & "_ButtonProgrammaCarico').className='ButtonGray';"
                Script &= "$('" & ClientID & "_ButtonDividiCarico').className='ButtonGray';"
                ' The change-plant action is highlighted in red and shows TableCambiaImpianto.
                Script &= "$('" & ClientID & "_ButtonCambiaImpianto').className='ButtonRed';"
                Script &= "$('" & ClientID & "_TableProgrammaCarico').hide();$('" & ClientID & "_TableCambiaImpianto').show();$('" & ClientID & "_TableDividiCarico').hide();"
                If IsSpostaCarico Then
                    Script &= "$('" & ClientID & "_ButtonSpostaCarico').className='ButtonGray';$('" & ClientID & "_TableSpostaCarico').hide();"
                End If
                Script &= "$('" & ClientID & "_ButtonRiproporCarico').className='ButtonGray';$('" & ClientID & "_TableRiproporCarico').hide();"
                Button.Attributes.Add("onclick", Script)
                Cell2.Controls.Add(Button)

                ' The spacer and the move button are added only for loads that may be moved, so
                ' the IDs used by the guarded script fragments exist exactly when IsSpostaCarico
                ' is true.
                If IsSpostaCarico Then
                    Label = New WebControls.Label
                    Label.Width = Unit.Pixel(30)
                    Label.Text = "&nbsp;"
                    Cell2.Controls.Add(Label)

                    Button = New HtmlControls.HtmlInputButton
                    Button.ID = "ButtonSpostaCarico"
                    Button.Attributes.Add("class", "ButtonGray")
                    If Language.ContainsKey("spostacaricoprod") Then
                        Button.Value = Language.Item("spostacaricoprod")
                    Else
                        Button.Value = "spostacaricoprod"
                    End If

                    Script = "$('" & ClientID & "_ButtonProgrammaCarico').className='ButtonGray';"
                    Script &= "$('" & ClientID & "_ButtonDividiCarico').className='ButtonGray';"
                    Script &= "$('" & ClientID & "_ButtonCambiaImpianto').className='ButtonGray';"
                    Script &= "$('" & ClientID & "_TableProgrammaCarico').hide();$('" & ClientID & "_TableCambiaImpianto').hide();$('" & ClientID & "_TableDividiCarico').hide();"
                    ' The move action shows its panel and turns its button green, while every
                    ' other panel is hidden.
                    Script &= "$('" & ClientID & "_TableSpostaCarico').show();$('" & ClientID & "_ButtonSpostaCarico').className='ButtonGreen';"
                    Script &= "$('" & ClientID & "_ButtonRiproporCarico').className='ButtonGray';$('" & ClientID & "_TableRiproporCarico').hide();"
                    Button.Attributes.Add("onclick", Script)
                    Cell2.Controls.Add(Button)
                End If

                Row2.Cells.Add(Cell2)
                Table2.Rows.Add(Row2)

                Row2 = New WebControls.TableRow
                Cell2 = New WebControls.TableCell
                Cell2.ColumnSpan = 4
                Cell2.Text = "&nbsp;"
                Row2.Cells.Add(Cell2)
                Table2.Rows.Add(Row2)

                ' Every panel is appended under the toolbar in the same cell. Their order fixes
                ' only their vertical position, since the scripts keep at most one visible. Only
                ' the move builder receives the connection, which is still open at this point.
                Cell.Controls.Add(Table2)
                GeneraWindowCaricoProduzioneSimulato_Tabella_RiproporCarico(Cell, caricoproduzione)
                GeneraWindowCaricoProduzioneSimulato_Tabella_ProgrammaCarico(Cell, caricoproduzione)
                GeneraWindowCaricoProduzioneSimulato_Tabella_CambiaImpianto(Cell, caricoproduzione)
                GeneraWindowCaricoProduzioneSimulato_Tabella_DividiCarico(Cell, caricoproduzione)
                GeneraWindowCaricoProduzioneSimulato_Tabella_SpostaCarico(Cell, caricoproduzione, cn)


                Row.Cells.Add(Cell)
                Table.Rows.Add(Row)
            End If

            ' The window gets the summary table only here, after every step has succeeded. An
            ' exception anywhere above leaves the window with just the header.
            Window.Controls.Add(Table)

#End Region

            ' Normal-path close. The Finally repeats the check so the connection is released after
            ' an exception as well.
            cn.Close()

        Catch ex As Exception
            ' Exceptions are logged with the current user and swallowed, so the caller sees no
            ' error and the window renders only what was added before the failure.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If cn.State <> ConnectionState.Closed Then
                cn.Close()
            End If
        End Try
    End Sub

    '---------------------------Funzione che popola intestazione box del simulatore carico produzione
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_Intestazione(ByRef Window As WebWindow.WebWindow)
        ' Builds the one-row header: a 60-pixel icon cell and an explanatory text cell. Failures
        ' are logged and swallowed, so the main table can still follow.
        Try

            Dim Table As New WebControls.Table
            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing

            Dim Div As HtmlControls.HtmlGenericControl = Nothing

            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 3
            Table.CellSpacing = 3

            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Pixel(60)

            Div = New HtmlControls.HtmlGenericControl("DIV")
            ' The icon is chosen purely by CSS: IconDiv plus the class name stored in Login.Icona.
            Div.Attributes.Add("Class", "IconDiv " & Login.Icona)

            Cell.Controls.Add(Div)
            Row.Cells.Add(Cell)

            Cell = New WebControls.TableCell
            If Language.ContainsKey("spiegazionecaricoproduzione") Then
                Cell.Text = Language.Item("spiegazionecaricoproduzione")
            Else
                Cell.Text = "spiegazionecaricoproduzione"
            End If
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)

            Window.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    '---------------------------Funzione che popola la tabella riproponi carico del simulatore carico produzione
    Private Sub GeneraWindowCaricoProduzioneSimulato_Tabella_RiproporCarico(ByRef CellP As WebControls.TableCell, ByVal CaricoProduzione As PWKernel.FunzioniOrdiniProduzione.CaricoProduzione)
        ' Builds the resize panel inside the toolbar cell. It offers a choice between two ways of
        ' reproportioning the load, and a confirm button that posts the choice through Ajax.
        Try
            Dim Table As New WebControls.Table
            Dim Row As WebControls.TableRow = Nothing
            Dim Cell As WebControls.TableCell = Nothing

            Dim Radio As HtmlControls.HtmlInputRadioButton = Nothing
            Dim Button As HtmlControls.HtmlInputButton = Nothing

            Dim Script As String = Nothing

            ' This ID must stay in step with the TableRiproporCarico references in every toolbar
            ' script, or the show and hide calls will miss this panel.
            Table.ID = "TableRiproporCarico"
            Table.CssClass = "WhiteTable"
            Table.Width = Unit.Percentage(100)
            Table.CellPadding = 1
            Table.CellSpacing = 0
            ' Hidden when reopening with confermato=ricalcoladatafine, matching the gray resize
            ' button. In every other case this panel is the one visible at first.
            If Request("confermato") = "ricalcoladatafine" Then
                Table.Attributes.Add("style", "display:none")
            End If

            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.ColumnSpan = 4
            Cell.CssClass = "RedCell"
            If Language.ContainsKey("spiegazioneriproporcarico") Then
                Cell.Text = Language.Item("spiegazioneriproporcarico")
            Else
                Cell.Text = "spiegazioneriproporcarico"
            End If
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New WebControls.TableRow
            ' The row ID lets CheckedDataToString collect the checked radio value from this row at
            ' click time, through the rendered id ClientID_rowriproporcarico.
            Row.ID = "rowriproporcarico"
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(40)
            If Language.ContainsKey("consideraaltricarichi") Then
                Cell.Text = Language.Item("consideraaltricarichi")
            Else
                Cell.Text = "consideraaltricarichi"
            End If
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Radio = New HtmlControls.HtmlInputRadioButton
            ' Both radios share the name riproporcarico, so the browser allows only one to be
            ' checked. "true" (consider other loads) is preselected, and "false" selects
            ' reproportioning over the whole day.
            Radio.Value = "true"
            Radio.Checked = True
            Radio.Name = "riproporcarico"
            Cell.Controls.Add(Radio)
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(40)
            If Language.ContainsKey("riproporzionasuintgiorno") Then
                Cell.Text = Language.Item("riproporzionasuintgiorno")
            Else
                Cell.Text = "riproporzionasuintgiorno"
            End If
            Row.Cells.Add(Cell)
            Cell = New WebControls.TableCell
            Cell.Width = Unit.Percentage(10)
            Radio = New HtmlControls.HtmlInputRadioButton
            Radio.Value = "false"
            Radio.Name = "riproporcarico"
            Cell.Controls.Add(Radio)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.ColumnSpan = 4
            Cell.Text = "&nbsp;"
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            Row = New WebControls.TableRow
            Cell = New WebControls.TableCell
            Cell.ColumnSpan = 4
            Cell.HorizontalAlign = HorizontalAlign.Right
            Button = New HtmlControls.HtmlInputButton
            Button.ID = "ButtonConferma"
            Button.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("conferma") Then
                Button.Value = Language.Item("conferma")
            Else
                Button.Value = "conferma"
            End If
            ' Request values go through JavaScriptStringEncode because the whole query string ends
            ' up inside a single-quoted JavaScript literal in the onclick attribute.
            Script = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            Script &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            Script &= "&azione=riproporcaricoprodsim"
            Script &= "&chiavecarico=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavecarico"))
            ' This fragment closes the quoted literal, concatenates the URI-encoded radio choice
            ' read at click time, and reopens the literal. The final string is therefore evaluated
            ' in the browser, not built on the server.
            Script &= "&consaltricarichi='+encodeURIComponent(CheckedDataToString('" & ClientID & "_rowriproporcarico','value'))+'"
            ' Script is handed to GeneraUrl before it is embedded in the click handler below.
            GeneraUrl(Script, True, True, True)
            ' On click, the action and function key lists of the window are deactivated first. The
            ' request is then posted with confermato=true appended, into the container named by
            ' the encoded container2 request value.
            Button.Attributes.Add("onclick", "DeActivateActionKeyList('windowcaricoprodsim');DeActivateFunctionKeyList('toolwindowcaricoprodsim');AjaxExecute('" & Script & "&confermato=true','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowcaricoprodsim');")
            Cell.Controls.Add(Button)
            Row.Cells.Add(Cell)
            Table.Rows.Add(Row)

            CellP.Controls.Add(Table)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region


End Class
