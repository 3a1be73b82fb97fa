' Builds the ASP.NET table of time recordings for one production programme. Each recording loaded
' by programme key becomes one row with these columns: start, end, worked hours, pause hours,
' pause button, employees, lots, an optional checked quantity, defects and a defects button. In
' Mobile mode a cascade-menu call is also made for each row. The fields Login, Utility, Language,
' FunzioniOrdiniProduzione and ModalitaScheda must be set before the method runs. Worked hours and
' defects are added into running totals that the caller owns, and blank rows pad the table to at
' least six rows.
Imports System.Data.Odbc
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PWKernel
Imports TelnoVan.TelnoVan

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Supplies Login.Utente, which is logged together with any exception caught while the table is
    ''' built.
    ''' </summary>
    Private Login As TelnoVan.TelnoVan.StrutturaLogin
    ''' <summary>
    ''' Helper object used here for hour formatting and for error logging.
    ''' </summary>
    Private Utility As TelnoVan.TelnoVan
    ''' <summary>
    ''' Tooltip texts looked up by key; a missing key makes the key itself the tooltip.
    ''' </summary>
    Private Language As System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Source of the recordings, which are loaded by programme key over the ODBC connection.
    ''' </summary>
    Private FunzioniOrdiniProduzione As PWKernel.FunzioniOrdiniProduzione
    Private FunzioniAnagrafiche As PWKernel.FunzioniAnagrafiche
    ''' <summary>
    ''' Decides the widths of the first two columns and whether a Mobile-only menu column is added
    ''' to each row.
    ''' </summary>
    Private ModalitaScheda As TelnoVan.TelnoVan.ModalitaScheda

    ''' <summary>
    ''' Returns the filled table, or Nothing if anything throws. TotaleOre and TotaleDifettosita are
    ''' increased rather than reset, so the caller must initialise them and can pass the same
    ''' variables across several programmes. For example, recordings of 1.50 and 2.25 hours add 3.75
    ''' to TotaleOre. DBData is used only to load the recordings, and ListaProgramma is only passed
    ''' on to the cascade-menu call.
    ''' </summary>
    Private Function StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Dati(ByRef DBData As OdbcConnection,
                                                                                      ByVal FaseProd As PWKernel.FunzioniOrdiniProduzione.FasediProduzione,
                                                                                      ByVal ProgrammaProd As PWKernel.FunzioniOrdiniProduzione.ProgrammaProduzione,
                                                                                      ByVal Impianto As PWKernel.FunzioniAnagrafiche.ImpiantoProduzione,
                                                                                      ByRef TotaleOre As Decimal,
                                                                                      ByRef TotaleDifettosita As Integer,
                                                                                      ByVal ListaProgramma As System.Collections.ArrayList) As System.Web.UI.WebControls.Table
        ' If an exception is raised midway, the ByRef totals keep whatever was already added
        ' before the failure.
        Try
            'Creo la tabella che contiene tutti i programmi di produzione
            Dim TabellaProgramma As System.Web.UI.WebControls.Table
            TabellaProgramma = New System.Web.UI.WebControls.Table
            TabellaProgramma.CssClass = "CoolGrid"
            TabellaProgramma.Width = Unit.Percentage(100)
            TabellaProgramma.CellPadding = 0
            TabellaProgramma.CellSpacing = 0
            ' Row counter starting at 1; after the loop it equals the number of recordings plus
            ' one, and the padding loop starts from that value.
            Dim RigaPresente As Integer
            RigaPresente = 1

            'Riempio la tabella fasi di produzione
            Dim ListaRilevazioni As System.Collections.ArrayList = FunzioniOrdiniProduzione.RecuperaRilevazioniDaChiaveProgramma(DBData, ProgrammaProd.Chiave)
            ' Rows appear in the order the list is returned; an empty list leaves only the six
            ' padding rows.
            For Each rilevazione As PWKernel.FunzioniOrdiniProduzione.RilevazioneOre In ListaRilevazioni
                Dim RigaProgramma As System.Web.UI.WebControls.TableRow
                RigaProgramma = New System.Web.UI.WebControls.TableRow()
                RigaProgramma.CssClass = "WhiteRow"

                'COLONNA PROGRAMMATO
                Dim CellaProgramma As System.Web.UI.WebControls.TableCell
                CellaProgramma = New System.Web.UI.WebControls.TableCell()

                ' A cell turns red when the lot quantity exceeds delivered plus non-recovered
                ' quantity. For example, 100 > 90 + 5 turns red, while 100 > 95 + 5 does not. The
                ' same test is repeated on every data cell except the two button cells.
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"

                ' The optional control column and the Mobile menu column each take width from the
                ' two date columns, so every layout sums to 100%. Desktop without control gives
                ' 26+26+8+8+4+8+8+8+4 = 100. Mobile with control gives 20+20+8+8+4+8+8+8+8+4 plus
                ' the 4% menu cell = 100.
                If Impianto.Controllo = True Then
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaProgramma.Width = Unit.Percentage(20)
                    Else
                        CellaProgramma.Width = Unit.Percentage(22)
                    End If
                Else
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaProgramma.Width = Unit.Percentage(24)
                    Else
                        CellaProgramma.Width = Unit.Percentage(26)
                    End If
                End If
                ' Start timestamp shown day first, with a dot between hours and minutes.
                CellaProgramma.Text = rilevazione.DataOraInizio.ToString("dd/MM/yyyy HH.mm")
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA CONCESSO
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"

                If Impianto.Controllo = True Then
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaProgramma.Width = Unit.Percentage(20)
                    Else
                        CellaProgramma.Width = Unit.Percentage(22)
                    End If
                Else
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaProgramma.Width = Unit.Percentage(24)
                    Else
                        CellaProgramma.Width = Unit.Percentage(26)
                    End If
                End If


                ' An end date of 1 January year 1, which is the default DateTime date, is treated
                ' as no end time and leaves the cell empty; the time part is not checked.
                If rilevazione.DataOraFine.Year <> 1 OrElse rilevazione.DataOraFine.Month <> 1 OrElse rilevazione.DataOraFine.Day <> 1 Then
                    CellaProgramma.Text = rilevazione.DataOraFine.ToString("dd/MM/yyyy HH.mm")
                End If
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA ORE DI LAVORO
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                CellaProgramma.Width = Unit.Percentage(8)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Right

                ' TotaleOre is held as a string and parsed with the current culture; a value that
                ' cannot be parsed throws and makes the whole method return Nothing. Only positive
                ' values are shown and summed, so zero-hour recordings leave the cell blank.
                If Decimal.Parse(rilevazione.TotaleOre) > 0 Then
                    ' The display goes through the converter, but the raw parsed value is what is
                    ' added to the running total.
                    CellaProgramma.Text = Utility.ConvertFromHHCCToHHMM(rilevazione.TotaleOre)
                    TotaleOre = TotaleOre + Decimal.Parse(rilevazione.TotaleOre)
                End If
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA ORE DI PAUSA
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                CellaProgramma.Width = Unit.Percentage(8)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Right
                ' Ordinary and other pause totals are shown as a single sum and only when that sum
                ' is positive.
                If rilevazione.TotOrePausaOr + rilevazione.TotOrePausaSt > 0 Then CellaProgramma.Text = Utility.ConvertFromHHCCToHHMM(rilevazione.TotOrePausaOr + rilevazione.TotOrePausaSt)
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA VISUALIZZA PAUSE
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                CellaProgramma.Width = Unit.Percentage(4)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Center

                ' The same Url variable is rebuilt for the pause button and again for the defects
                ' button.
                Dim Url As String = ""
                ' The pause button exists only when there are pauses; otherwise the 4% cell stays
                ' empty so the columns stay aligned.
                If rilevazione.TotOrePausaOr + rilevazione.TotOrePausaSt > 0 Then
                    Dim Bottone As New System.Web.UI.HtmlControls.HtmlInputButton()
                    Bottone.Attributes.Add("class", "ButtonInfo")
                    ' Unlike the defects button, this query fixes page to 2 and targets the
                    ' container named in the request's container2 value.
                    Url = "app=" & Request("app")
                    Url = Url & "&page=2"
                    Url = Url & "&azione=" & "visualizzapause"
                    Url = Url & "&chiaverilevazione=" & rilevazione.Chiave
                    Me.GeneraUrl(Url, True, True, False, True)
                    ' The query goes as it is into its single-quoted string in the onclick, where
                    ' its GeneraUrl fragments run; the container is encoded.
                    Bottone.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');")
                    ' The tooltip falls back to the literal key when the dictionary has no
                    ' translation.
                    If Language.ContainsKey("visualizzapause") = True Then
                        Bottone.Attributes.Add("title", Language("visualizzapause"))
                    Else
                        Bottone.Attributes.Add("title", "visualizzapause")
                    End If
                    CellaProgramma.Controls.Add(Bottone)
                End If
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA NUMERO DIPENDENTI
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                CellaProgramma.Width = Unit.Percentage(8)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Right
                ' NumDipendenti is written without formatting or a red-cell width override beyond
                ' the 8% set above.
                CellaProgramma.Text = rilevazione.NumDipendenti
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA LOTTI LAVORATI
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                CellaProgramma.Width = Unit.Percentage(8)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Right
                ' Math.Round with no mode rounds halves to even, so 2.5 lots shows as 2 and 3.5
                ' shows as 4.
                CellaProgramma.Text = Math.Round(rilevazione.Quantita, 0)
                RigaProgramma.Cells.Add(CellaProgramma)

                'COLONNA QUANTITA' CONTROLLO
                If Impianto.Controllo = True Then
                    CellaProgramma = New System.Web.UI.WebControls.TableCell()
                    If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                    CellaProgramma.Width = Unit.Percentage(8)
                    CellaProgramma.HorizontalAlign = HorizontalAlign.Right
                    ' N0 drops decimals and adds culture group separators, for example 12345
                    ' becomes 12,345 under an English culture.
                    CellaProgramma.Text = rilevazione.QuantitaControllata.ToString("N0")
                    RigaProgramma.Cells.Add(CellaProgramma)
                End If

                'COLONNA DIFETTOSITA
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                CellaProgramma.Width = Unit.Percentage(8)
                If rilevazione.Quantita > (rilevazione.QuantitaVersata + rilevazione.TotaleNonRecuperati) Then CellaProgramma.CssClass = "BoldRedCell"
                CellaProgramma.HorizontalAlign = HorizontalAlign.Right
                CellaProgramma.Text = rilevazione.TotaleDifettosita.ToString("N0")
                ' Defects are summed for every recording, including ones that show 0.
                TotaleDifettosita = TotaleDifettosita + rilevazione.TotaleDifettosita
                RigaProgramma.Cells.Add(CellaProgramma)

                'CELLA VISUALIZZA DIFETTOSITA
                CellaProgramma = New System.Web.UI.WebControls.TableCell()
                CellaProgramma.Width = Unit.Percentage(4)
                CellaProgramma.HorizontalAlign = HorizontalAlign.Center
                Dim BottoneDiffettosita As New System.Web.UI.HtmlControls.HtmlInputButton()
                BottoneDiffettosita.Attributes.Add("class", "ButtonInfo")
                Url = "app=" & Request("app")
                Url = Url & "&page=" & Request("page")
                Url = Url & "&azione=" & "visualizzadifettosita"
                Url = Url & "&chiaverilevazione=" & rilevazione.Chiave
                Me.GeneraUrl(Url, True, True, False, True)
                ' The AJAX result goes to a container id built from this control's ClientID plus
                ' the programme key, so each programme on the page has its own defects target. The
                ' page value is copied from the current request.
                BottoneDiffettosita.Attributes.Add("onclick", "AjaxExecute('" & Url & "','" & Me.ClientID & "_ContainerDifettosita_" & ProgrammaProd.Chiave & "' ,'POST');")
                If Language.ContainsKey("infodifettosita") = True Then
                    BottoneDiffettosita.Attributes.Add("title", Language("infodifettosita"))
                Else
                    BottoneDiffettosita.Attributes.Add("title", "infodifettosita")
                End If
                CellaProgramma.Controls.Add(BottoneDiffettosita)
                RigaProgramma.Cells.Add(CellaProgramma)


                ' Only in Mobile mode is the row handed, with its phase, programme, recording and
                ' plant context, to the cascade-menu method.
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                    'COLONNA MENU FUNZIONI
                    StampaTabellaFasiProduzione_RigheDati_Programma_Rilevazioni_Dati_CascadeMenu(RigaProgramma, FaseProd, ProgrammaProd, rilevazione, Impianto, ListaProgramma)
                End If

                TabellaProgramma.Rows.Add(RigaProgramma)
                RigaPresente = RigaPresente + 1
            Next

            ' Pads the table up to six rows: with 2 recordings the counter is 3 and four blank
            ' rows are added, while with 6 or more recordings none are added.
            For index As Integer = RigaPresente To 6
                ' Each blank row repeats the data row's cell widths so the padding lines up with
                ' the columns above it.
                Dim RigaVuota = New System.Web.UI.WebControls.TableRow()
                RigaVuota.CssClass = "WhiteRow"
                Dim CellaVuota = New System.Web.UI.WebControls.TableCell()
                If Impianto.Controllo = True Then
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaVuota.Width = Unit.Percentage(20)
                    Else
                        CellaVuota.Width = Unit.Percentage(22)
                    End If
                Else
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaVuota.Width = Unit.Percentage(24)
                    Else
                        CellaVuota.Width = Unit.Percentage(26)
                    End If
                End If
                ' A non-breaking space gives the cell content so the blank row keeps its height.
                CellaVuota.Text = "&nbsp;"
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                If Impianto.Controllo = True Then
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaVuota.Width = Unit.Percentage(20)
                    Else
                        CellaVuota.Width = Unit.Percentage(22)
                    End If
                Else
                    If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                        CellaVuota.Width = Unit.Percentage(24)
                    Else
                        CellaVuota.Width = Unit.Percentage(26)
                    End If
                End If
                CellaVuota.Text = "&nbsp;"
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(8)
                CellaVuota.Text = ""
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(8)
                CellaVuota.Text = ""
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(4)
                CellaVuota.Text = ""
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(8)
                CellaVuota.Text = "&nbsp;"
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(8)
                CellaVuota.Text = "&nbsp;"
                RigaVuota.Cells.Add(CellaVuota)

                ' Mirrors the optional checked-quantity column of the data rows.
                If Impianto.Controllo = True Then
                    CellaVuota = New System.Web.UI.WebControls.TableCell()
                    CellaVuota.Width = Unit.Percentage(8)
                    CellaVuota.Text = "&nbsp;"
                    RigaVuota.Cells.Add(CellaVuota)
                End If

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(8)
                CellaVuota.Text = ""
                RigaVuota.Cells.Add(CellaVuota)

                CellaVuota = New System.Web.UI.WebControls.TableCell()
                CellaVuota.Width = Unit.Percentage(4)
                CellaVuota.Text = ""
                RigaVuota.Cells.Add(CellaVuota)

                ' Mirrors the Mobile menu column with the 4% width that completes the 100% layout.
                If ModalitaScheda = TelnoVan.TelnoVan.ModalitaScheda.Mobile Then
                    CellaVuota = New System.Web.UI.WebControls.TableCell()
                    CellaVuota.Width = Unit.Percentage(4)
                    CellaVuota.HorizontalAlign = HorizontalAlign.Center
                    CellaVuota.Text = ""
                    RigaVuota.Cells.Add(CellaVuota)
                End If


                TabellaProgramma.Rows.Add(RigaVuota)
            Next
            Return TabellaProgramma

        Catch ex As Exception
            ' The error is logged with the current user, and Nothing is returned, so callers must
            ' check for it before adding the table to the page.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

End Class
