' Builds the editable data section of the production-recording window for one order. The section
' is a fieldset holding a two-column table. The left column has start and end date and time,
' either a pressing count or a produced quantity, weight, and on control plants a controlled
' quantity. The right column has the employee count, machine count and an employee picker. Each
' field takes its posted request value first, then the stored recording's value, then a default.
' Order and product are loaded first, and the fieldset is attached to CellPrincipale only at the
' very end, so an exception anywhere before that is logged and leaves the cell without it.
Imports System.Web.UI.WebControls
Imports TelnoVan.Extensions

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

    'Dichiara oggetti


#Region "Gestione Cronologia Astronomica"

#Region "Rilevazione Ore"

    ''' <summary>
    ''' Reads the order key from request item "chiaveordine", loads the order and its product
    ''' through DBData, and looks up rounding decimals per unit in an_unitmisura before building
    ''' each field. UtilizzaNumeroStampateGALDANEX swaps the quantity row for an integer pressing
    ''' count. SpecUM and SpecUMCoeff add a second quantity in a specific unit, linked to the main
    ''' one by the coefficient, but only when both have a value. Rilevazione.Chiave &gt; 0 marks a
    ''' recording that already exists.
    ''' </summary>
    Private Sub GeneraWindowModificaRilevazione_Tabella_Dati(ByRef DBData As Odbc.OdbcConnection, ByRef Window As WebWindow.WebWindow, ByRef CellPrincipale As System.Web.UI.WebControls.TableCell, _
       ByVal Rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre, ByVal UtilizzaNumeroStampateGALDANEX As Boolean, ByVal Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione, _
       ByVal SpecUM As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione, ByVal SpecUMCoeff As PWKernel.FunzioniOrdiniProduzione.SpecificaProduzione)
        'Apre la connessione per i dati
        Dim DBCommessa As New Odbc.OdbcConnection
        Try
            'Apre una connessione con il database del connector
            With DBCommessa
                ' DBCommessa is opened on Login.DBString; the Finally block closes it on every
                ' exit path, including when a later step throws.
                .ConnectionString = Login.DBString
                .Open()
            End With

            ' NumeroDecimali is reused in turn for the specific quantity, the main quantity and
            ' the weight; each section resets it before its own lookup, so values never carry over
            ' between sections.
            Dim NumeroDecimali As Integer = 0
            Dim DecimaliArrotondamento As String = ""

            'Recupera l'ordine
            Dim OrdineProduzione As PWKernel.FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, CType(Request.Item("chiaveordine"), Integer), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            ' An order key that does not resolve to a positive Chiave raises an error whose
            ' message carries the raw request value; the Catch block logs it and nothing is
            ' rendered.
            If Not OrdineProduzione.Chiave > 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request.Item("chiaveordine"))
            End If

            Dim Prodotto As PWKernel.FunzioniProdotti.Prodotto = FunzioniProdotti.PrelevaProdotto(DBData, OrdineProduzione.CodiceProdotto, False, False)
            ' A product with a blank code is treated as not found and follows the same logging
            ' path.
            If Trim(Prodotto.Codice) = "" Then
                Throw New Exception("er_PrelevaProdotto_" & OrdineProduzione.CodiceProdotto)
            End If

            ' Returns the onchange call to ControlloQuantitaRilevata with ten quoted arguments:
            ' textbox ID, description, an empty third value, unit, generic code, two more empty
            ' values, JDE code, decimals and secondary description. The product values are
            ' captured from Prodotto above and inserted into the string as they are.
            Dim ContollaNumeroStampata = Function(ID As String, Decimali As Integer) As String
                                             'Chiama il codice javascript che controlla la quantità prodotta
                                             Dim Script As String = "ControlloQuantitaRilevata('" & ID & "','" & Prodotto.DescrizioneProdotto & "', '', '" & Prodotto.UnitaMisura & "', '" & Prodotto.CodiceProdottoGenerico & "', '', '', '" & _
                                             Prodotto.CodiceJDE & "', '" & Decimali & "','" & Prodotto.DescrizioneProdottoSecondaria & "' );"
                                             Return Script
                                         End Function
            Dim PulsanteSalva As System.Web.UI.HtmlControls.HtmlInputButton = Nothing

            ' The legend is translated with the key "datirilevazione"; the fieldset wraps the
            ' whole two-column table.
            Dim FieldSetDatiRilevazione As New System.Web.UI.HtmlControls.HtmlGenericControl("FieldSet")
            Dim LegendaRilevazione As New System.Web.UI.HtmlControls.HtmlGenericControl("Legend") With {.InnerText = Language.Translate("datirilevazione")}
            FieldSetDatiRilevazione.Controls.Add(LegendaRilevazione)

            Dim LabelUnitaMisura As Label

            Dim TableDatiRilevazione As New System.Web.UI.WebControls.Table() With {.Width = Unit.Percentage(100), .CssClass = "WhiteTable"}

            'Definisce la tabella Dati
            Dim RowTableDati As New System.Web.UI.WebControls.TableRow

            ' The left cell (62%) holds the times and quantity grid; the right cell created later
            ' (38%) holds employees and machines.
            Dim CellTableDatiSx As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(62)}

            'Definisci la tabella dati rilevazione
            Dim TableTempi As New System.Web.UI.WebControls.Table()
            TableTempi.Width = Unit.Percentage(100)
            TableTempi.CssClass = "CoolGrid"

            Dim RowTempi As New System.Web.UI.WebControls.TableRow()
            RowTempi.Style.Add("height", "25px")

            Dim LegendaTempi As New System.Web.UI.WebControls.TableCell() With {.Text = Language.Translate("orari"), .CssClass = "BlueCell", .Width = Unit.Percentage(10)}
            RowTempi.Cells.Add(LegendaTempi)

            LegendaTempi = New System.Web.UI.WebControls.TableCell() With {.Text = Language.Translate("inizio"), .CssClass = "BlueCell", .Width = Unit.Percentage(5)}
            RowTempi.Cells.Add(LegendaTempi)

            Dim ValoreTempiIni As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(19)}

            'Data rilevazione Inizio
            Dim DataRilevazioneInizio As New System.Web.UI.WebControls.Table()
            Dim RigaDataRilevazione As New System.Web.UI.WebControls.TableRow()

            Dim DataRilevazone As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(40)}

            ' The start date picker is placed in the same Container5 element that the end picker
            ' and the employee popup also use.
            Dim SelezionaDataIni As New SelezionaData.SelezionaData(Login, "SelDataRilevazioneIni", Me.ClientID & "_Container5", False)
            SelezionaDataIni.CssClass = "SelezionaDataInLine"
            SelezionaDataIni.Width = Unit.Percentage(35)
            SelezionaDataIni.HighLight = True
            ' The date source is chosen in order: the posted datarilevazioneini if Utility.IsDate
            ' accepts it, then the stored start, then today. If(...,"") passes an empty string
            ' instead of Nothing when the key is absent.
            If Utility.IsDate(If(Request.Item("datarilevazioneini"), "")) Then
                SelezionaDataIni.Parse(Request.Item("datarilevazioneini"))
            ElseIf Rilevazione.DataOraInizio.Year <> 1 OrElse Rilevazione.DataOraInizio.Month <> 1 OrElse Rilevazione.DataOraInizio.Day <> 1 Then
                SelezionaDataIni.Date(Rilevazione.DataOraInizio)
            Else
                SelezionaDataIni.Date(Date.Now)
            End If
            DataRilevazone.Controls.Add(SelezionaDataIni)
            RigaDataRilevazione.Cells.Add(DataRilevazone)

            DataRilevazone = New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(60)}

            'Ora/minuti Rilevazione Inizio
            Dim OreMinuti As New ControlliGrafici.SplitCell()
            With OreMinuti
                .SeparatorText = ":"
            End With

            'Ora Rilevazione
            Dim Ora As New System.Web.UI.WebControls.TextBox() With {.ID = "TextOraRilevazioneIni", .CssClass = "InputRed", .Width = Unit.Pixel(20)}
            Ora.Style.Add("text-align", "center")
            Ora.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            ' A posted hour wins; otherwise the stored start hour is used only when the start date
            ' is set; otherwise the box stays empty. The hour is not padded, so 7 shows as "7".
            If Request.Item("orarilevazioneini").IsNotEmpty Then
                Ora.Text = Request.Item("orarilevazioneini")
            ElseIf Rilevazione.DataOraInizio.Year <> 1 OrElse Rilevazione.DataOraInizio.Month <> 1 OrElse Rilevazione.DataOraInizio.Day <> 1 Then
                Ora.Text = Rilevazione.DataOraInizio.Hour
            End If
            OreMinuti.LeftControl = Ora
            'Minuti rilevazione
            Dim Minuti As New System.Web.UI.WebControls.TextBox() With {.ID = "TextMinutiRilevazioniIni", .CssClass = "InputRed", .Width = Unit.Pixel(20)}
            Minuti.Style.Add("text-align", "center")
            Minuti.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If Request.Item("minutirilevazioneini").IsNotEmpty Then
                ' Minutes are padded to two digits whether they come from the request or the
                ' record, so "5" becomes "05" and the split cell reads 7:05.
                Minuti.Text = Request.Item("minutirilevazioneini").ToString.PadLeft(2, "0")
            ElseIf Rilevazione.DataOraInizio.Year <> 1 OrElse Rilevazione.DataOraInizio.Month <> 1 OrElse Rilevazione.DataOraInizio.Day <> 1 Then
                Minuti.Text = Rilevazione.DataOraInizio.Minute.ToString.PadLeft(2, "0")
            End If
            OreMinuti.RightControl = Minuti
            DataRilevazone.Controls.Add(OreMinuti)
            RigaDataRilevazione.Cells.Add(DataRilevazone)
            DataRilevazioneInizio.Rows.Add(RigaDataRilevazione) 'aggiunge la riga alla tabella Data rilevazone inizio
            ValoreTempiIni.Controls.Add(DataRilevazioneInizio) 'aggiunge la tabella alla cella
            RowTempi.Cells.Add(ValoreTempiIni) 'Aggiunge la cella alla riga
            LegendaTempi = New System.Web.UI.WebControls.TableCell() With {.Text = Language.Translate("fine"), .Width = Unit.Percentage(8), .CssClass = "BlueCell"}
            RowTempi.Cells.Add(LegendaTempi)
            Dim ValoreTempiFine As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(18)}

            'Data rilevazione Fine
            Dim DataRilevazioneFine As New System.Web.UI.WebControls.Table()
            RigaDataRilevazione = New System.Web.UI.WebControls.TableRow()
            DataRilevazone = New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(40)}
            Dim SelezionaDataFine As New SelezionaData.SelezionaData(Login, "SelDataRilevazioneFine", Me.ClientID & "_Container5", False)
            SelezionaDataFine.HighLight = True
            ' The end date follows the same precedence as the start, using the "fine" request keys
            ' and DataOraFine. Unlike the start picker, it keeps its default CSS class and width.
            If Utility.IsDate(If(Request.Item("datarilevazionefine"), "")) Then
                SelezionaDataFine.Parse(Request.Item("datarilevazionefine"))
            ElseIf Rilevazione.DataOraFine.Year <> 1 OrElse Rilevazione.DataOraFine.Month <> 1 OrElse Rilevazione.DataOraFine.Day <> 1 Then
                SelezionaDataFine.Date(Rilevazione.DataOraFine)
            Else
                SelezionaDataFine.Date(Date.Now)
            End If
            DataRilevazone.Controls.Add(SelezionaDataFine)
            RigaDataRilevazione.Cells.Add(DataRilevazone)
            DataRilevazone = New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(60)}
            'Ora/minuti Rilevazione Fine
            OreMinuti = New ControlliGrafici.SplitCell()
            With OreMinuti
                .SeparatorText = ":"
            End With

            'Ora Rilevazione fine
            Ora = New System.Web.UI.WebControls.TextBox() With {.ID = "TextOraRilevazioneFine", .CssClass = "InputRed", .Width = Unit.Pixel(20)}
            Ora.Style.Add("text-align", "center")
            Ora.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
            ' The end hour and minutes mirror the start fields, using orarilevazionefine,
            ' minutirilevazionefine and DataOraFine.
            If Request.Item("orarilevazionefine").IsNotEmpty Then
                Ora.Text = Request.Item("orarilevazionefine")
            ElseIf Rilevazione.DataOraFine.Year <> 1 OrElse Rilevazione.DataOraFine.Month <> 1 OrElse Rilevazione.DataOraFine.Day <> 1 Then
                Ora.Text = Rilevazione.DataOraFine.Hour
            End If
            OreMinuti.LeftControl = Ora
            'Minuti rilevazione fine
            Minuti = New System.Web.UI.WebControls.TextBox() With {.ID = "TextMinutiRilevazioneFine", .CssClass = "InputRed", .Width = Unit.Pixel(20)}
            Minuti.Style.Add("text-align", "center")
            Minuti.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
            If Request.Item("minutirilevazionefine").IsNotEmpty Then
                Minuti.Text = Request.Item("minutirilevazionefine").ToString.PadLeft(2, "0")
            ElseIf Rilevazione.DataOraFine.Year <> 1 OrElse Rilevazione.DataOraFine.Month <> 1 OrElse Rilevazione.DataOraFine.Day <> 1 Then
                Minuti.Text = Rilevazione.DataOraFine.Minute.ToString.PadLeft(2, "0")
            End If
            OreMinuti.RightControl = Minuti
            DataRilevazone.Controls.Add(OreMinuti)
            RigaDataRilevazione.Cells.Add(DataRilevazone)
            DataRilevazioneFine.Rows.Add(RigaDataRilevazione)
            ValoreTempiFine.Controls.Add(DataRilevazioneFine)
            RowTempi.Cells.Add(ValoreTempiFine)
            TableTempi.Rows.Add(RowTempi) 'Riga tempi inizio -fine
            '-------------------------- TABELLA NUMERO STAMPATE E QUANTITà PRODOTTA E PESO -----------------------
            RowTempi = New System.Web.UI.WebControls.TableRow()
            ' The second row carries the pressing count or quantity, then the weight cells.
            RowTempi.Style.Add("height", "25px")
            ' The same row shows either the number of pressings or the produced quantity,
            ' depending on UtilizzaNumeroStampateGALDANEX.
            Dim CellStampate As New System.Web.UI.WebControls.TableCell() With {.Text = If(UtilizzaNumeroStampateGALDANEX, Language.Translate("numerostampata"), Language.Translate("qtaprodotta")), .CssClass = "BlueCell"}
            RowTempi.Cells.Add(CellStampate)
            Dim ValoreStampate As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(25), .ColumnSpan = 2}

            'Definisce le caselle di testo
            Dim CasellaTesto As System.Web.UI.WebControls.TextBox
            'Qui metto la costante GALDANEX perche in produzione funzionano solo le GALDANEX e non gli impianti controllo in modo differente
            If UtilizzaNumeroStampateGALDANEX Then
                ' se utilizzo il numero stampate mostro solo una quantità intera
                CasellaTesto = New System.Web.UI.WebControls.TextBox() With {.ID = "TextNumeroStampata", .CssClass = "InputRedRight", .Width = Unit.Percentage(90)}
                ' The pressing count accepts only whole numbers. Its stored value is read back
                ' from Rilevazione.Nota and is shown only for an existing recording.
                CasellaTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
                If Request.Item("numerostampata").IsNotEmpty Then
                    CasellaTesto.Text = Request.Item("numerostampata")
                ElseIf Rilevazione.Chiave > 0 Then
                    CasellaTesto.Text = Rilevazione.Nota
                End If
                ' The quantity check on change is wired only for non-control plants, with 0
                ' decimals because the count is an integer.
                If Not Impianto.Controllo Then
                    CasellaTesto.Attributes.Add("onchange", ContollaNumeroStampata(CasellaTesto.ID, 0))
                End If

                ValoreStampate.Controls.Add(CasellaTesto)
            Else

                'inserisce la quantità specifica se esistente
                If SpecUM.Valore.IsNotEmpty AndAlso SpecUMCoeff.Valore.IsNotEmpty Then
                    ' These client IDs are the targets of the sync script below. They must stay
                    ' equal to the control's ClientID plus "_" plus the textbox IDs TextQuantita
                    ' and TextQuantitaSpecifica; renaming either textbox ID would detach the
                    ' script.
                    Dim IDQuantitaPrNascost As String = Me.ClientID & "_TextQuantita"

                    Dim IDQuantitaPrimariaNascost As String = Me.ClientID & "_TextQuantitaSpecifica"

                    'Imposta il numero di decimali per la quantita specifica
                    NumeroDecimali = NumeroDecimaliQuantita
                    ' The specific unit's decimals come from the DECIMALIARROTONDAMENTO column of
                    ' the an_unitmisura row whose CODICE equals SpecUM.Valore; appending "" turns
                    ' a Nothing result into an empty string.
                    DecimaliArrotondamento = Utility.GetCodeValue(DBData, "an_unitmisura", SpecUM.Valore, "CODICE", "DECIMALIARROTONDAMENTO", True, Nothing, "", -1) & ""
                    ' Integer.TryParse writes 0 into NumeroDecimali when it fails, so the fallback
                    ' must be reassigned afterwards. For example, an empty lookup "" gives 0,
                    ' which is then reset to NumeroDecimaliQuantita.
                    If Not Integer.TryParse(DecimaliArrotondamento, NumeroDecimali) Then NumeroDecimali = NumeroDecimaliQuantita


                    CasellaTesto = New System.Web.UI.WebControls.TextBox() With {.ID = "TextQuantitaSpecifica", .CssClass = "InputRedRight", .Width = Unit.Percentage(35)}
                    CasellaTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                    If Request.Item("quantitaspecifica").IsNotEmpty Then
                        CasellaTesto.Text = Request.Item("quantitaspecifica")
                    ElseIf Rilevazione.QuantitaSpecifica > 0 Then
                        ' A stored specific quantity is shown only when positive, rounded to the
                        ' unit's decimals: 12.3456 with 2 decimals shows 12.35. Zero leaves the
                        ' box blank.
                        CasellaTesto.Text = Math.Round(Rilevazione.QuantitaSpecifica, NumeroDecimali)
                    End If
                    ValoreStampate.Controls.Add(CasellaTesto)

                    ' The label shows the specific unit, and its tooltip shows the coefficient
                    ' that links it to the product's unit.
                    LabelUnitaMisura = New Label() With {.Text = SpecUM.Valore, .ToolTip = Language.Translate("specificacoeff") & ": " & SpecUMCoeff.Valore}
                    LabelUnitaMisura.Style.Add("margin", "2%")
                    ValoreStampate.Controls.Add(LabelUnitaMisura)
                    ' The opening parenthesis here is closed after the main quantity's unit under
                    ' the same condition. The row then reads: specific quantity, specific unit,
                    ' and the main quantity with its unit in parentheses.
                    ValoreStampate.Controls.Add(New Label() With {.Text = "("})

                    Dim ScriptMoltiplicazione As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")
                    ' Typing in the main quantity calls dividiValori with the source ID, the
                    ' coefficient, the specific-quantity ID and NumeroDecimaliQuantita. Commas in
                    ' the coefficient become dots, so "2,5" is emitted as the JavaScript number
                    ' 2.5. The decimals passed are NumeroDecimaliQuantita, not the unit-specific
                    ' value computed above.
                    ScriptMoltiplicazione.InnerHtml = String.Format("j( '#{0}' ).keyup(function() {{dividiValori('{1}', {2},'{3}',{4});}});", {IDQuantitaPrNascost, IDQuantitaPrNascost, SpecUMCoeff.Valore.Replace(",", "."), IDQuantitaPrimariaNascost, NumeroDecimaliQuantita})
                    ' The reverse direction: typing the specific quantity calls moltiplicaValori
                    ' to fill the main box, then triggers its change event. This is needed because
                    ' setting a value from script does not fire change, and without the trigger
                    ' the main box's onchange quantity check would not run.
                    ScriptMoltiplicazione.InnerHtml += String.Format("j( '#{0}' ).keyup(function() {{moltiplicaValori('{1}', {2},'{3}',{4}); j('#{5}').trigger('change')}});", {IDQuantitaPrimariaNascost, IDQuantitaPrimariaNascost, SpecUMCoeff.Valore.Replace(",", "."), IDQuantitaPrNascost, NumeroDecimaliQuantita, IDQuantitaPrNascost})

                    ' The script element is added to the user control's own Controls, not to the
                    ' fieldset, so it is rendered outside the table layout.
                    Controls.Add(ScriptMoltiplicazione)
                End If
                'Imposta il numero di decimali per la quantita prodotta
                NumeroDecimali = NumeroDecimaliQuantita
                ' The main quantity's decimals come from the product's own unit, with the same
                ' lookup and fallback as the specific quantity.
                DecimaliArrotondamento = Utility.GetCodeValue(DBData, "an_unitmisura", Prodotto.UnitaMisura, "CODICE", "DECIMALIARROTONDAMENTO", True, Nothing, "", -1) & ""
                If Not Integer.TryParse(DecimaliArrotondamento, NumeroDecimali) Then NumeroDecimali = NumeroDecimaliQuantita
                CasellaTesto = New System.Web.UI.WebControls.TextBox() With {.ID = "TextQuantita", .CssClass = "InputRedRight", .Width = Unit.Percentage(35)}
                CasellaTesto.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                If Request.Item("quantita").IsNotEmpty Then
                    CasellaTesto.Text = Request.Item("quantita")
                ElseIf Rilevazione.Quantita > 0 Then
                    ' A stored quantity is shown only when positive, rounded to those decimals.
                    CasellaTesto.Text = Math.Round(Rilevazione.Quantita, NumeroDecimali)
                End If
                ' On non-control plants the check runs with the unit's decimals; when a specific
                ' quantity exists, it is also reached through the change event triggered by the
                ' script.
                If Not Impianto.Controllo Then
                    CasellaTesto.Attributes.Add("onchange", ContollaNumeroStampata(CasellaTesto.ID, NumeroDecimali))
                End If
                ValoreStampate.Controls.Add(CasellaTesto)

                LabelUnitaMisura = New Label() With {.Text = Prodotto.UnitaMisura}
                LabelUnitaMisura.Style.Add("margin-left", "3%")
                ValoreStampate.Controls.Add(LabelUnitaMisura)
                ' This closing parenthesis uses the same SpecUM/SpecUMCoeff test as the block that
                ' opened it, so the pair always appears together.
                If SpecUM.Valore.IsNotEmpty AndAlso SpecUMCoeff.Valore.IsNotEmpty Then ValoreStampate.Controls.Add(New Label() With {.Text = ")"})
            End If

            RowTempi.Cells.Add(ValoreStampate)

            'QuantitaPesi
            Dim Peso As New System.Web.UI.WebControls.TableCell() With {.CssClass = "BlueCell", .Text = Language.Translate("peso"), .Width = Unit.Percentage(5)}

            'Nasconde il campo se non gestito
            If Not ListaParametri.GetFlag("USAPESO") Then Peso.Style.Add("display", "none")

            ' The weight label and value cells are always added. When USAPESO is off they are only
            ' hidden with display:none, so TextPeso still exists in the page.
            RowTempi.Cells.Add(Peso)

            'Imposta il numero di decimali per il peso
            NumeroDecimali = Me.NumeroDecimali
            ' Weight decimals start from the class-level Me.NumeroDecimali, which the local
            ' variable of the same name shadows. The unit lookup replaces that default only when
            ' the product has a non-blank weight unit.
            If Prodotto.UnitaMisuraPeso.Trim.IsNotEmpty Then
                DecimaliArrotondamento = Utility.GetCodeValue(DBData, "an_unitmisura", Prodotto.UnitaMisuraPeso, "CODICE", "DECIMALIARROTONDAMENTO", True, Nothing, "", -1) & ""
                If Not Integer.TryParse(DecimaliArrotondamento, NumeroDecimali) Then NumeroDecimali = Me.NumeroDecimali
            End If

            Dim QuantitaPeso As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(20)}

            'Nasconde il campo se non gestito
            If Not ListaParametri.GetFlag("USAPESO") Then QuantitaPeso.Style.Add("display", "none")

            'Definisce la casella di testo
            Dim TextPeso As New System.Web.UI.WebControls.TextBox() With {.ID = "TextPeso", .CssClass = "InputRedRight", .Width = Unit.Percentage(40)}
            TextPeso.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            Dim PesoGiaInseritoTotale As Decimal = 0

            'Valorizza il peso se è gia stato rilevato
            If Request.Item("peso").IsNotEmpty Then
                TextPeso.Text = Request.Item("peso")
            ElseIf Rilevazione.Chiave > 0 Then
                ' Unlike the quantities, the weight is shown for any existing recording, even
                ' zero, which appears as "0".
                TextPeso.Text = Math.Round(Rilevazione.Peso, NumeroDecimali)
            End If
            QuantitaPeso.Controls.Add(TextPeso)

            'Definisce e aggiunge quantita peso
            Dim LabelPesoTeorico As New System.Web.UI.WebControls.Label() With {.ToolTip = Language.Translate("pesoteoricosingolo")}
            LabelPesoTeorico.Style.Add("margin-left", "10px")
            ' The label shows the theoretical unit weight: the product weight converted by
            ' ConversionePesoProdotti for its weight unit, rounded to the weight decimals,
            ' followed by the unit.
            LabelPesoTeorico.Text = Language.Translate("punit") & ": " & Math.Round(Utility.ConversionePesoProdotti(Prodotto.UnitaMisuraPeso, Prodotto.Peso), NumeroDecimali) & " " & Prodotto.UnitaMisuraPeso
            QuantitaPeso.Controls.Add(LabelPesoTeorico)

            RowTempi.Cells.Add(QuantitaPeso)

            ' Control plants add a controlled-quantity field. With USAPESO on, the current row is
            ' closed so the field gets its own row; with it off, the field continues on the same
            ' row after the hidden weight cells.
            If Impianto.Controllo Then 'impianto controllo: si inserisce la quantità controllata
                If ListaParametri.GetFlag("USAPESO") Then
                    TableTempi.Rows.Add(RowTempi) 'aggiunge la riga temp alla tabella dati rilevazione
                    RowTempi = New System.Web.UI.WebControls.TableRow()
                    RowTempi.Style.Add("height", "25px")
                End If
                Dim CellaQuantitaControllata As New System.Web.UI.WebControls.TableCell() With {.CssClass = "BlueCell", .Text = Language.Translate("qtycontr"), .ToolTip = Language.Translate("quantitacontrollata")}
                RowTempi.Cells.Add(CellaQuantitaControllata)

                Dim QuantitaControllata As New System.Web.UI.WebControls.TableCell() With {.ColumnSpan = 2, .Width = Unit.Percentage(25)}

                Dim TextQuantitaControllata As New System.Web.UI.WebControls.TextBox() With {.ID = "TextQuantitaControllata", .CssClass = "InputRedRight", .Width = Unit.Percentage(45)}
                TextQuantitaControllata.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                If Request.Item("quantitacontrollata").IsNotEmpty Then
                    TextQuantitaControllata.Text = Request.Item("quantitacontrollata")
                ElseIf Rilevazione.Chiave > 0 Then
                    ' A stored controlled quantity is shown rounded to a whole number for any
                    ' existing recording.
                    TextQuantitaControllata.Text = Math.Round(Rilevazione.QuantitaControllata, 0)
                End If
                QuantitaControllata.Controls.Add(TextQuantitaControllata)

                LabelUnitaMisura = New Label() With {.Text = Prodotto.UnitaMisura}
                LabelUnitaMisura.Style.Add("margin-left", "3%")
                QuantitaControllata.Controls.Add(LabelUnitaMisura)

                RowTempi.Cells.Add(QuantitaControllata)
                'Funziona sempre per l'impianto controllo solo che uno può inserire o il peso e può non inserire la quantità controllata o viceversa
                If ListaParametri.GetFlag("USAPESO") Then
                    ' On its own row the box is widened to 80% in pressing-count mode or 35%
                    ' otherwise, and a three-column empty cell pads the rest of the row.
                    If UtilizzaNumeroStampateGALDANEX Then
                        TextQuantitaControllata.Width = Unit.Percentage(80)
                    Else
                        TextQuantitaControllata.Width = Unit.Percentage(35)
                    End If

                    Dim ColonnaVuota As New System.Web.UI.WebControls.TableCell() With {.ColumnSpan = 3}
                    RowTempi.Cells.Add(ColonnaVuota)
                End If
            End If
            ' For non-control plants without weight, a three-column empty cell closes the quantity
            ' row.
            If Not Impianto.Controllo AndAlso Not ListaParametri.GetFlag("USAPESO") Then
                Dim ColonnaVuota As New System.Web.UI.WebControls.TableCell() With {.ColumnSpan = 3}
                RowTempi.Cells.Add(ColonnaVuota)
            End If

            ' The last open row of the left table is added here, whichever branch above ran.
            TableTempi.Rows.Add(RowTempi) 'aggiunge la riga temp alla tabella dati rilevazione
            CellTableDatiSx.Controls.Add(TableTempi) 'Aggingi la riga alla tabella dati rilevazione
            RowTableDati.Cells.Add(CellTableDatiSx) 'Aggiungle la cella dati alla riga principale

            Dim CellTableDatiDx As New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(38)}

            TableTempi = New System.Web.UI.WebControls.Table() With {.Width = Unit.Percentage(100), .CssClass = "CoolGrid"}

            RowTempi = New System.Web.UI.WebControls.TableRow()
            RowTempi.Style.Add("height", "25px")

            Dim CellaDipendenti As New System.Web.UI.WebControls.TableCell() With {.CssClass = "BlueCell", .Text = Language.Translate("numdipendenti"), .Width = Unit.Percentage(30)}
            RowTempi.Cells.Add(CellaDipendenti)

            CellaDipendenti = New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(20)}
            Dim TextDipendenti As New System.Web.UI.WebControls.TextBox() With {.ID = "TextNumDipendenti", .CssClass = "InputRedRight", .Width = Unit.Percentage(95)}
            ' The employee count accepts decimals; a stored count is shown rounded to 2 decimals,
            ' only when positive.
            TextDipendenti.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            If Request.Item("numerodipendenti").IsNotEmpty Then
                TextDipendenti.Text = Request.Item("numerodipendenti")
            ElseIf Rilevazione.NumDipendenti > 0 Then
                TextDipendenti.Text = Math.Round(Rilevazione.NumDipendenti, 2)
            End If
            CellaDipendenti.Controls.Add(TextDipendenti)
            RowTempi.Cells.Add(CellaDipendenti)

            Dim CellaMacchine As New System.Web.UI.WebControls.TableCell() With {.CssClass = "BlueCell", .Text = Language.Translate("nummacchine"), .Width = Unit.Percentage(25), .HorizontalAlign = HorizontalAlign.Right}
            RowTempi.Cells.Add(CellaMacchine)

            CellaMacchine = New System.Web.UI.WebControls.TableCell() With {.Width = Unit.Percentage(20)}
            Dim TextMacchine As New System.Web.UI.WebControls.TextBox() With {.ID = "TextNumMacchine", .CssClass = "InputRedRight", .Width = Unit.Percentage(95)}
            TextMacchine.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")
            If Request.Item("numeromacchine").IsNotEmpty Then
                TextMacchine.Text = Request.Item("numeromacchine")
            ElseIf Rilevazione.NumeroMacchine > 0 Then
                ' Machines come from the posted value, then the stored count rounded to an integer
                ' if positive, then the plant's NumeroMacchine. A new recording therefore starts
                ' with the plant's number.
                TextMacchine.Text = Math.Round(Rilevazione.NumeroMacchine, 0)
            Else
                TextMacchine.Text = Impianto.NumeroMacchine
            End If
            CellaMacchine.Controls.Add(TextMacchine)
            RowTempi.Cells.Add(CellaMacchine)

            'SelezioneDipendenti
            TableTempi.Rows.Add(RowTempi)

            RowTempi = New System.Web.UI.WebControls.TableRow()
            RowTempi.Style.Add("height", "25px")

            Dim CellaSelDipendenti As New System.Web.UI.WebControls.TableCell() With {.CssClass = "BlueCell", .Text = Language.Translate("seldipendenti")}
            RowTempi.Cells.Add(CellaSelDipendenti)

            Dim SelDipendenti As New System.Web.UI.WebControls.TableCell()
            ' The picker searches an_hr_dipendenti on the company connection
            ' Login.DBAziendaString. It shows each employee as name and surname through the SQL
            ' CONCAT expression and allows multiple selection.
            Dim PopupRicercaDipendenti As PopUpRicerca.PopupRicerca = New PopUpRicerca.PopupRicerca(Login, "RicercaDipendenti", "an_hr_dipendenti", Me.ClientID & "_Container4", Login.DBAziendaString, Application, Me.ClientID & "_Container5", False, Nothing)
            PopupRicercaDipendenti.DescriptionField = "CONCAT(NOME, ' ', COGNOME)"
            PopupRicercaDipendenti.Width = Unit.Percentage(100)

            Dim ElencoDipendenti As List(Of String) = FunzioniAnagrafiche.RecuperaListaDipendentiAutorizzatiImpianto(Impianto.Codice)
            ' Only a Nothing result from the authorized-employee lookup is treated as an error; an
            ' empty list passes through to the filter.
            If ElencoDipendenti Is Nothing Then
                Throw New Exception("er_RecuperaListaDipendentiAutorizzatiImpianto_" & Impianto.Codice)
            End If

            ' The filter keeps employees authorized for the plant plus any whose REPARTOPROD is
            ' empty. Each code has its quotes doubled and Nothing turned into "", so codes A1 and
            ' O'B give CODICE IN('A1','O''B'). An empty list gives CODICE IN('').
            PopupRicercaDipendenti.Filter = "CODICE IN('" & String.Join("','", ElencoDipendenti.Select(Function(CodiceDip) (CodiceDip & "").Replace("'", "''")).ToArray()) & "') OR REPARTOPROD = ''"
            PopupRicercaDipendenti.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple
            ' Preselected codes come from the posted "dipendenti", else from the stored
            ' CodiceDipendente, but only when the stored NumDipendenti is positive.
            If Request.Item("dipendenti").IsNotEmpty Then
                PopupRicercaDipendenti.Value = Request.Item("dipendenti")
            ElseIf Rilevazione.NumDipendenti > 0 Then
                PopupRicercaDipendenti.Value = Rilevazione.CodiceDipendente
            End If
            ' Whether the picker is highlighted follows Impianto.SpecificaDipendenti.
            PopupRicercaDipendenti.HighLight = Impianto.SpecificaDipendenti
            SelDipendenti.Controls.Add(PopupRicercaDipendenti)

            SelDipendenti.ColumnSpan = 3
            RowTempi.Cells.Add(SelDipendenti)
            TableTempi.Rows.Add(RowTempi)
            ' On control plants with weight, the left table has three rows (times, quantity and
            ' weight, controlled quantity) while this table has two. The spacer row spanning all
            ' four columns here makes the counts match. Otherwise both tables have two rows.
            If Impianto.Controllo And ListaParametri.GetFlag("USAPESO") Then
                RowTempi = New System.Web.UI.WebControls.TableRow()
                RowTempi.Style.Add("height", "25px")

                Dim ColonnaVuota As New System.Web.UI.WebControls.TableCell() With {.ColumnSpan = 4}
                RowTempi.Cells.Add(ColonnaVuota)
                TableTempi.Rows.Add(RowTempi)
            End If

            'Aggiungi la tabella dati rilevazione
            CellTableDatiDx.Controls.Add(TableTempi)

            RowTableDati.Cells.Add(CellTableDatiDx)
            TableDatiRilevazione.Rows.Add(RowTableDati)
            FieldSetDatiRilevazione.Controls.Add(TableDatiRilevazione)
            ' The fieldset is attached only here, after every step above has succeeded.
            CellPrincipale.Controls.Add(FieldSetDatiRilevazione)

            DBCommessa.Close()
        Catch ex As Exception
            ' Exceptions are logged with the current user and not rethrown, so the caller gets no
            ' signal beyond the missing fieldset.
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' DBCommessa is closed here if the Try block did not reach its own Close, for example
            ' after an exception.
            If Not DBCommessa.State = ConnectionState.Closed Then DBCommessa.Close()
        End Try
    End Sub
#End Region


#End Region

End Class
