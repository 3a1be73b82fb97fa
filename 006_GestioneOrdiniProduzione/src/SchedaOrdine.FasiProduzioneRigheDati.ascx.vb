' Builds the table for one production phase on the order card. The header row holds the sequence
' number, the expand button, the nested phase detail and the state icons. An optional
' specifications block follows, with a toggle that runs in the browser. When the phase is
' expanded, one row is added for each production program. The open/closed state comes from the
' azione, chiavefase and fasiaperte request values, and the expand button posts back with
' AjaxExecute, sending the open-phase and open-spec lists along. If anything throws, it is logged
' and the function ends without a Return, so the caller gets Nothing.
Imports System.Web.UI
Imports PWKernel
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche
Imports TelnoVan.Extensions
Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl


#Region " Funzioni"
    ''' <summary>
    ''' NumFasi is used only to force the phase open when it is the only one. PrimaFaseRil and
    ''' ObjAnagFaseProd are passed straight to the builder for the phase detail cell.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati(ByRef DBData As Odbc.OdbcConnection, ByVal FaseProd As FasediProduzione, ByVal NumFasi As Integer, ByVal PrimaFaseRil As FasediProduzione, ByVal ObjAnagFaseProd As AnagraficaFasediProduzione) As WebControls.Table
        Try
            Dim BtnStatoOrdine As HtmlControls.HtmlInputButton = Nothing

            Dim FaseAperta As Boolean = False
            ' AndAlso stops CDbl from running unless azione matches. When it does match, an empty
            ' or non-numeric chiavefase makes CDbl throw, and the Catch below takes over. An
            ' explicit open or close for this phase takes priority over the fasiaperte list.
            If (Request("azione") & "").Trim = "chiudivisualizzafase" AndAlso CDbl((Request("chiavefase") & "").Trim) = FaseProd.Chiave Then
                FaseAperta = False
            Else
                If (Request("azione") & "").Trim = "aprivisualizzafase" AndAlso CDbl((Request("chiavefase") & "").Trim) = FaseProd.Chiave Then
                    FaseAperta = True
                Else
                    ' The leading comma lets the first key match the ",key," pattern. No comma is
                    ' added on the right, so the list needs a trailing comma for its last key to
                    ' match. For example, "5,12," becomes ",5,12," and contains ",12,", but "5,12"
                    ' does not.
                    If ("," & (Request("fasiaperte") & "").Trim).IndexOf("," & FaseProd.Chiave & ",") <> -1 Then
                        'fase aperta tra le precedenti
                        FaseAperta = True
                    End If
                End If
            End If
            'Se c'è solo una fase la apro, comunque
            If NumFasi = 1 Then FaseAperta = True

            'Se la fase non è soggetta a rilevazione non avere mai apertura.
            If FaseProd.SoggettaRilevazione = False Then
                ' This check runs last, so it overrides both the request state and the
                ' single-phase rule. A phase that is not subject to recording always renders
                ' collapsed.
                FaseAperta = False
            End If
            ' The programs are fetched even for a collapsed phase, but they are only used in the
            ' expanded branch at the end.
            Dim ListaProgrammaProduzione = FunzioniOrdiniProduzione.RecuperaProgrammaProduzioneDaChiaveFase(DBData, FaseProd.Chiave)
            Dim TabellaDati As New WebControls.Table
            TabellaDati.CssClass = "InTable"
            TabellaDati.Width = WebControls.Unit.Percentage(100)
            TabellaDati.CellPadding = 0
            TabellaDati.CellSpacing = 0

            Dim Riga As New WebControls.TableRow
            Riga.CssClass = "OrangeRow"
            Riga.Height = WebControls.Unit.Pixel(45)
            Riga.VerticalAlign = WebControls.VerticalAlign.Middle
            'Numero fase/sequenza e pulsante apertura fase

            Dim Cella As New WebControls.TableCell
            Cella.CssClass = "BlueCell"
            Cella.Width = WebControls.Unit.Pixel(60)
            Cella.Attributes.Add("style", "border:none")
            Cella.HorizontalAlign = WebControls.HorizontalAlign.Center

            Dim LblStato As New WebControls.Label

            LblStato.Attributes.Add("class", "BlueCell")

            If Language.ContainsKey("sequenzadellafase") Then
                LblStato.ToolTip = Language.Item("sequenzadellafase")
            Else
                LblStato.ToolTip = "sequenzadellafase"
            End If
            LblStato.ToolTip &= ": " & FaseProd.Sequenza

            LblStato.Text = "&nbsp;" & FaseProd.Sequenza & "&nbsp;"

            Cella.Controls.Add(LblStato)

            Dim BtnAzioni As New HtmlControls.HtmlInputButton

            Dim UrlApertura As String = "app=" & Uri.EscapeDataString(Request("app") & "")
            UrlApertura &= "&page=" & Uri.EscapeDataString(Request("page") & "")
            UrlApertura &= "&chiavefase=" & FaseProd.Chiave
            GeneraUrl(UrlApertura, True, True, True, True)

            ' The arrow shows the current state, and the URL asks for the opposite action, so each
            ' click toggles the phase.
            If FaseAperta Then
                BtnAzioni.Attributes.Add("class", "IconDivSmall ArrowDown")
                UrlApertura &= "&azione=chiudivisualizzafase"
            Else
                BtnAzioni.Attributes.Add("class", "IconDivSmall ArrowRight")
                UrlApertura &= "&azione=aprivisualizzafase"
            End If

            ' Each fragment closes the single-quoted JavaScript literal of the onclick script,
            ' appends encodeURIComponent of a hidden field, and then reopens the literal. The
            ' hidden values are therefore read when the user clicks, not when the page is
            ' rendered. This only works while UrlApertura sits inside single quotes in the script.
            UrlApertura &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
            UrlApertura &= "&specopen='+encodeURIComponent($('" & Me.ClientID & "_HiddenSpecOpen').value)+'"
            ' The response replaces the content of the ClientID_ContainerTableDati element.
            BtnAzioni.Attributes.Add("onclick", "AjaxExecute('" & UrlApertura & "','" & Me.ClientID & "_ContainerTableDati','POST',null,false);")

            Cella.Controls.Add(BtnAzioni)

            Riga.Cells.Add(Cella)
            Cella = New WebControls.TableCell
            ' The header row has four columns in total: sequence, this phase cell spanning two,
            ' and state. The spacer and program rows below also use four columns.
            Cella.ColumnSpan = 2
            Cella.Attributes.Add("style", "border:none")

            'Fase di produzione sottostante
            Cella.Controls.Add(StampaTabellaFasiProduzione_RigheDati_Fase(DBData, FaseProd, PrimaFaseRil, ObjAnagFaseProd))

            Riga.Cells.Add(Cella)

            'Stato fase 
            Cella = New WebControls.TableCell
            Cella.CssClass = "BlueCell"
            Cella.Attributes.Add("style", "border:none")
            Cella.Width = WebControls.Unit.Pixel(50)
            Cella.VerticalAlign = WebControls.VerticalAlign.Top
            ' A state not listed here leaves the cell without a state icon.
            Select Case FaseProd.StatoFase
                Case StatoOrdineProduzione.Lanciato
                    BtnStatoOrdine = New HtmlControls.HtmlInputButton
                    BtnStatoOrdine.Attributes.Add("class", "ButtonLoading")
                    Cella.Controls.Add(BtnStatoOrdine)
                Case StatoOrdineProduzione.Sospeso
                    BtnStatoOrdine = New HtmlControls.HtmlInputButton
                    BtnStatoOrdine.Attributes.Add("class", "ButtonPause")
                    Cella.Controls.Add(BtnStatoOrdine)
                Case StatoOrdineProduzione.Anomalia
                    BtnStatoOrdine = New HtmlControls.HtmlInputButton
                    BtnStatoOrdine.Attributes.Add("class", "ButtonLoadingRed")
                    Cella.Controls.Add(BtnStatoOrdine)
                Case StatoOrdineProduzione.Autorizzato
                    BtnStatoOrdine = New HtmlControls.HtmlInputButton
                    BtnStatoOrdine.Attributes.Add("class", "ButtonLoadingorange")
                    Cella.Controls.Add(BtnStatoOrdine)
                Case StatoOrdineProduzione.Evaso
                    BtnStatoOrdine = New HtmlControls.HtmlInputButton
                    BtnStatoOrdine.Attributes.Add("class", "ButtonTick")
                    Cella.Controls.Add(BtnStatoOrdine)
            End Select

            If Not FaseAperta Then
                ' The to-book marker shows only on a collapsed phase. For example, with 100
                ' produced, 80 booked and 10 not recoverable, 100 is greater than 90 and the
                ' marker shows. With 90 produced it does not.
                If FaseProd.QuantitaProdotta > FaseProd.QuantitaVersata + FaseProd.QuantitaNonRecuperata Then
                    Dim BtnDaVersare As New HtmlControls.HtmlInputButton
                    BtnDaVersare.Attributes.Add("class", "ButtonBlueAsteriskBlink")
                    If Language.ContainsKey("at_quantitadaversare") Then
                        BtnDaVersare.Attributes.Add("title", Language.Item("at_quantitadaversare"))
                    Else
                        BtnDaVersare.Attributes.Add("title", "at_quantitadaversare")
                    End If

                    Cella.Controls.Add(BtnDaVersare)
                End If
            End If

            Riga.Cells.Add(Cella)

            TabellaDati.Rows.Add(Riga)

            Dim RigaSpecifiche As WebControls.TableRow

            Dim ListaMateriali = FunzioniOrdiniProduzione.RecuperaSpecificheProduzioneFase(DBData, FaseProd.Chiave)
            ' A Nothing result is treated as an error that carries the phase key. An empty list
            ' simply skips the specifications block.
            If ListaMateriali Is Nothing Then Throw New Exception("er_RecuperaSpecificheProduzione_" & FaseProd.Chiave)
            If ListaMateriali.Count > 0 Then
                RigaSpecifiche = New WebControls.TableRow
                RigaSpecifiche.CssClass = "OrangeRow"

                Cella = New WebControls.TableCell
                Cella.Attributes.Add("style", "border:none")
                RigaSpecifiche.Cells.Add(Cella)
                Cella = New WebControls.TableCell
                Cella.ColumnSpan = 2
                Cella.Attributes.Add("style", "border:none")
                Cella.CssClass = "BlueCell"
                Dim BtnSpecifiche As New HtmlControls.HtmlInputButton With {.ID = "ButtonToggleSpec" & FaseProd.Chiave}
                ' Unlike fasiaperte, specopen gets a comma on both sides. For example, "3,7"
                ' becomes ",3,7," and contains ",7,". Trim runs after the concatenation, so spaces
                ' inside the list are not removed.
                If ("," & Request("specopen") & ",").Trim.Contains("," & FaseProd.Chiave & ",") Then
                    BtnSpecifiche.Attributes.Add("class", "BtnShowSpec ButtonMinus")
                Else
                    BtnSpecifiche.Attributes.Add("class", "BtnShowSpec ButtonPlus")
                End If
                BtnSpecifiche.Attributes.Add("key", FaseProd.Chiave)
                BtnSpecifiche.Style.Add("vertical-align", "bottom")
                ' The script shows or hides the element ClientID_TableSpec_key, swaps the Plus and
                ' Minus classes, and updates the hidden specopen list. Opening appends ",key".
                ' Closing searches for ",key," inside ",App,", cuts it out, and drops any trailing
                ' comma. For example, with App "3,7" and key 7 the match is at 2, so "3," + ""
                ' gives "3,", which trims to "3".
                BtnSpecifiche.Attributes.Add("onclick", "javascript:if(this.classList.contains('ButtonMinus')){" &
                        vbTab & "$('" & Me.ClientID & "_TableSpec_" & FaseProd.Chiave & "').hide();" &
                        vbTab & "this.classList.remove('ButtonMinus');" &
                        vbTab & "this.classList.add('ButtonPlus');" &
                        "   var App = $('" & Me.ClientID & "_HiddenSpecOpen').value;" &
                        "   var Trova = '," & FaseProd.Chiave & ",';   let position = parseInt((',' + App + ',').search(Trova));" &
                        "   App = position>=0 ? App.substring(0, position) + App.substring(position + Trova.length - 1, App.length) : App;" &
                        "   $('" & Me.ClientID & "_HiddenSpecOpen').value = App.charAt(App.length - 1) == ',' ? App.substring(0, App.length - 1) : App;" &
                        "} else {" &
                        vbTab & "$('" & Me.ClientID & "_TableSpec_" & FaseProd.Chiave & "').show();" &
                        vbTab & "this.classList.remove('ButtonPlus');" &
                        vbTab & "this.classList.add('ButtonMinus');   $('" & Me.ClientID & "_HiddenSpecOpen').value = $('" & Me.ClientID & "_HiddenSpecOpen').value + '," & FaseProd.Chiave & "'" &
                        "}")


                Cella.Controls.Add(BtnSpecifiche)
                Cella.Controls.Add(New WebControls.Literal With {.Text = "&nbsp;" & Language.Translate("specifiche", "") & ": "})
                RigaSpecifiche.Cells.Add(Cella)
                Cella = New WebControls.TableCell
                Cella.Attributes.Add("style", "border:none")
                RigaSpecifiche.Cells.Add(Cella)
                TabellaDati.Rows.Add(RigaSpecifiche)

                RigaSpecifiche = New WebControls.TableRow
                RigaSpecifiche.CssClass = "OrangeRow"

                Cella = New WebControls.TableCell
                Cella.Attributes.Add("style", "border:none")
                RigaSpecifiche.Cells.Add(Cella)
                Cella = New WebControls.TableCell
                Cella.ColumnSpan = 2
                Cella.Attributes.Add("style", "border:none")
                'Riempio Specifiche
                Cella.Controls.Add(StampaTabellaFasiProduzione_RigheDati_Specifiche_Fase(DBData, FaseProd, ListaMateriali, TabellaDati))
                RigaSpecifiche.Cells.Add(Cella)
                Cella = New WebControls.TableCell
                Cella.Attributes.Add("style", "border:none")
                RigaSpecifiche.Cells.Add(Cella)
                TabellaDati.Rows.Add(RigaSpecifiche)

                RigaSpecifiche = New WebControls.TableRow
                RigaSpecifiche.CssClass = "OrangeRow"

                Cella = New WebControls.TableCell
                ' This spacer spans all four columns and ends the specifications block.
                Cella.ColumnSpan = 4
                Cella.Height = WebControls.Unit.Pixel(9)
                Cella.Attributes.Add("style", "border:none")
                RigaSpecifiche.Cells.Add(Cella)
                TabellaDati.Rows.Add(RigaSpecifiche)
            End If

            'Programmi di produzione
            If FaseAperta Then

                ' The first row is only a blank four-column spacer between the header and the
                ' programs.
                Dim RigaPrograma As New WebControls.TableRow
                Dim CellaPrg As New WebControls.TableCell

                CellaPrg.ColumnSpan = 4
                CellaPrg.Text = "&nbsp;"
                RigaPrograma.Cells.Add(CellaPrg)
                TabellaDati.Rows.Add(RigaPrograma)

                ' Each program row has four cells: an empty BlueCell, a 30px cell holding an empty
                ' ProcessoSmall div, the program detail, and a trailing empty BlueCell.
                For Each Programma As ProgrammaProduzione In ListaProgrammaProduzione
                    RigaPrograma = New WebControls.TableRow
                    CellaPrg = New WebControls.TableCell
                    CellaPrg.CssClass = "BlueCell"
                    RigaPrograma.Cells.Add(CellaPrg)
                    CellaPrg = New WebControls.TableCell
                    CellaPrg.CssClass = "BlueCell"
                    CellaPrg.Width = WebControls.Unit.Pixel(30)
                    CellaPrg.HorizontalAlign = WebControls.HorizontalAlign.Center
                    CellaPrg.VerticalAlign = WebControls.VerticalAlign.Top
                    Dim LblNumPrg As New HtmlControls.HtmlGenericControl("DIV")
                    LblNumPrg.Attributes.Add("class", "ProcessoSmall")
                    CellaPrg.Controls.Add(LblNumPrg)
                    RigaPrograma.Cells.Add(CellaPrg)

                    'Visualizzazione programma di produzione
                    CellaPrg = New WebControls.TableCell
                    ' The full program list goes along with each program, so the detail builder
                    ' can see the other programs of the phase.
                    CellaPrg.Controls.Add(StampaTabellaFasiProduzione_RigheDati_Programma(DBData, FaseProd, Programma, ListaProgrammaProduzione))
                    RigaPrograma.Cells.Add(CellaPrg)

                    CellaPrg = New WebControls.TableCell
                    CellaPrg.CssClass = "BlueCell"
                    CellaPrg.Text = ""
                    RigaPrograma.Cells.Add(CellaPrg)

                    TabellaDati.Rows.Add(RigaPrograma)
                Next
            End If

            Return TabellaDati
        Catch ex As Exception
            ' After logging, execution leaves the Try without a Return, so Nothing is returned.
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Function

#End Region

End Class
