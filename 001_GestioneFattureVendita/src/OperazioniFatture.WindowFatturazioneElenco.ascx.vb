' Builds the invoicing list window: a heading table, then a scrolling table whose header, body and
' footer come from four helper methods, plus keyboard handlers and two empty DIVs for modal
' windows. GeneraWindowFatturazione_Elenco opens both ODBC connections, reads the five column
' flags, builds the base query string Url and calls the helpers in a fixed order. Intestazione
' runs first because it can append to Url and set FattSingolaXClieSped through ByRef, and both
' values are then passed to the Dati builder. Each method logs its own exceptions through
' Utility.LogRecord and does not rethrow them, so a failure leaves part of the window unbuilt.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports TelnoVan
Imports TelnoVan.Extensions
Imports PWKernel
Imports ControlliGrafici

Partial Public Class OperazioniFatture
    Inherits System.Web.UI.UserControl

#Region "FATTURAZIONE SINGOLA / MULTIPLA / DI MASSA"

#Region "MODALITA' ESECUZIONE"

    ''' <summary>
    ''' Entry point that builds the whole window and adds it to this user control. Any exception is
    ''' logged and swallowed, so the caller cannot tell whether the window was built. The Finally
    ''' block closes whichever connection is still open.
    ''' </summary>
    Private Sub GeneraWindowFatturazione_Elenco()
        ' Both connections are created outside the Try so the Finally block can read their State
        ' even when ConnectionString or Open fails. DBData uses the company database string and
        ' DBDataStorico uses Login.DBString.
        Dim DBData As New OdbcConnection
        Dim DBDataStorico As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            DBDataStorico.ConnectionString = Login.DBString
            DBDataStorico.Open()

            'PARAMETRI INTERNI
            '---------------------------------------------------
            'Fix 097190
            Dim FattSingolaXModCons As Boolean = ListaParametri.GetFlag("FATTSINGOLAXMODCONS", False)
            ' When a parameter is missing its flag defaults to False. Each flag set to True adds
            ' one column to the header and changes the header's width arithmetic.
            Dim FattSingolaXModSped As Boolean = ListaParametri.GetFlag("FATTSINGOLAXMODSPED", False)
            Dim FattSingolaXScontoPag As Boolean = ListaParametri.GetFlag("FATTSINGOLAXSCONTOPAG", False)
            Dim FattSingolaXBancaApp As Boolean = ListaParametri.GetFlag("FATTSINGOLAXBANCAAPP", False)
            Dim FattSingolaXBancaClie As Boolean = ListaParametri.GetFlag("FATTSINGOLAXBANCACLIE", False)
            ' This stays False unless the action is fatturazionecentralizzata, an elemento is
            ' given and that element's billing client has financial parameters with a positive
            ' Codice.
            Dim FattSingolaXClieSped As Boolean = False 'Flag che viene settato all'interno della routine Intestazione
            '---------------------------------------------------

            'URL FINESTRA                   
            Dim Url As String = ""
            ' Url is a query string without a leading '?'. Intestazione may add cliefattelemento
            ' to it, and the Dati and Footer builders then receive it.
            Url = "app=" & Request("app")
            Url = Url & "&page=" & Request("page")
            Url = Url & "&azione=" & Request("azione")

            'CREO LA FINESTRA
            '---------------------------------------------------
            Dim WindowFatturazione_Elenco As New WebWindow.WebWindow(Login, "windowfatturazione_elenco", True, Request("container2"))
            ' Fixed pixel size of the window.
            WindowFatturazione_Elenco.Width = 950
            WindowFatturazione_Elenco.Height = 510
            'TITOLO DELLA FINESTRA
            If Language.ContainsKey(Request("azione")) Then
                ' The title is the translation keyed by the action name. When no translation
                ' exists, the raw request value is HTML-encoded before it is shown, because it
                ' comes straight from the client.
                WindowFatturazione_Elenco.Title = Language.Item(Request("azione"))
            Else
                WindowFatturazione_Elenco.Title = Server.HtmlEncode(Request("azione"))
            End If


            'GENERO RIQUADRO INTESTAZIONE
            '---------------------------------------------------
            GeneraWindowFatturazione_Elenco_Intestazione(DBData, WindowFatturazione_Elenco, Url, FattSingolaXClieSped)

            'SCROLLTABLE CORPO FINESTRA
            '----------------------------------------------------
            Dim ScrollTable As New ScrollTable(Login, Me.ClientID, "containerfattcent", 360, True, 719, True, True)
            ' The heading table was added to the window by Intestazione, so the ScrollTable is
            ' added after it and renders below it.
            WindowFatturazione_Elenco.Controls.Add(ScrollTable)

            'HEADER SCROLLTABLE DIV CORPO
            '-------------------------------------------------------------------------------
            Dim InserimentoStrutturaCorpo As Boolean = False            'Variabile che mi serve per capire se ho trovato qualche carattere strano e quindi devo inserire  delle ulteriori strutture contenitive(tr&td)

            ' Client script shared by the header's check-all and uncheck-all buttons and by the
            ' body. When no checkbox named 'elementi' is ticked in this control's TableElementi,
            ' the Conferma button turns grey and is disabled. Otherwise it turns blue and is
            ' enabled.
            Dim OnClickAction As String = "if(CheckedDataToString('" & Me.ClientID & "_TableElementi','elementi') == ''){" & _
                                            "$('" & Me.ClientID & "_ButtonConferma').className='ButtonGray'; $('" & Me.ClientID & "_ButtonConferma').disabled = true;}" & _
                                            "else{$('" & Me.ClientID & "_ButtonConferma').className='ButtonBlue'; $('" & Me.ClientID & "_ButtonConferma').disabled = false;}"
            ' The header receives the same five flags as the body so its optional columns line up
            ' with the body's. FattSingolaXClieSped is not passed here; the header decides its
            ' last column from the action alone.
            ScrollTable.Header = GeneraWindowFatturazione_Elenco_Header(OnClickAction, FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag, FattSingolaXBancaApp, FattSingolaXBancaClie)
            ' This receives the Url and FattSingolaXClieSped as Intestazione left them.
            ' InserimentoStrutturaCorpo starts False and is handed to the Dati builder and then to
            ' the Footer builder.
            ScrollTable.Body = GeneraWindowFatturazione_Elenco_Dati(DBData, DBDataStorico, OnClickAction, Url, InserimentoStrutturaCorpo, FattSingolaXClieSped, FattSingolaXModSped, FattSingolaXModCons, FattSingolaXScontoPag, FattSingolaXBancaApp, FattSingolaXBancaClie)
            ScrollTable.Footer = GeneraWindowFatturazione_Elenco_Footer(Url, InserimentoStrutturaCorpo)
            ' The footer cell spans two columns and takes the full width.
            ScrollTable.Footer.Attributes.Add("colspan", "2")
            ScrollTable.Footer.Width = Unit.Percentage(100)

            'KEYBOARD MANAGER
            '-------------------------------------------------------------------------------
            Dim KeyboardListAction As KeyboardManager.KeyboardButtonsListAction

            ' Pressing Enter in this window activates the Conferma button.
            KeyboardListAction.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardManager As New KeyboardManager(Login, KeyboardListAction, "windowfatturazione_elenco")
            Me.Controls.Add(KeyboardManager)

            ' A second manager is registered under the toolbar's own key. Its function list is
            ' passed as declared, with no members assigned.
            Dim KeyboardToolBarListAction As KeyboardManager.KeyboardButtonsListFunction
            Dim KeyboardToolBarManager As New KeyboardManager(Login, KeyboardToolBarListAction, "toolwindowfatturazione_elenco")
            Me.Controls.Add(KeyboardToolBarManager)

            'CREO UN DIV PER LE FINESTRE MODALI     
            '-------------------------------------------------------------------------------
            Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
            Container4.ID = "Container4"
            Me.Controls.Add(Container4)

            Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
            Container5.ID = "Container5"
            Me.Controls.Add(Container5)

            'AGGIUNGO LA FINESTRA ALL'USERCONTROL
            '-------------------------------------------------------------------------------
            Me.Controls.Add(WindowFatturazione_Elenco)

            ' Explicit close on the normal path. The Finally block checks State, so it does not
            ' close these connections a second time.
            DBData.Close()
            DBDataStorico.Close()

        Catch Err As Exception
            ' Only the error and the current user are recorded. Any controls added before the
            ' failure stay in the control tree.
            Utility.LogRecord(Err, Login.Utente)
        Finally

            'CHIUDO CONNESSIONE SE APERTA
            '----------------------------
            If DBData.State <> Data.ConnectionState.Closed Then
                DBData.Close()
            End If
            If DBDataStorico.State <> Data.ConnectionState.Closed Then
                DBDataStorico.Close()
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Adds a one-row table with an icon and descriptive text to the window. For the centralized
    ''' action with an element it also outputs two values through ByRef: Url gains cliefattelemento,
    ''' and FattSingolaXClieSped may be set. If the element is not found, the exception thrown below
    ''' is caught here. In that case the heading table is never added and both ByRef values remain
    ''' unchanged.
    ''' </summary>
    Private Sub GeneraWindowFatturazione_Elenco_Intestazione(ByRef DBData As System.Data.Odbc.OdbcConnection, ByRef Window As WebWindow.WebWindow, ByRef Url As String, ByRef FattSingolaXClieSped As Boolean)
        Try
            'CREO TABELLA
            Dim TableInfoElementi As New WebControls.Table
            TableInfoElementi.CssClass = "WhiteTable"
            TableInfoElementi.Width = Unit.Percentage(100)
            TableInfoElementi.CellPadding = 3
            TableInfoElementi.CellSpacing = 0

            '----------------------------------------------------------------------------------------------------------
            'RIGA INFO    -------------------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------
            'RIGA INFO    -------------------------------------------------------------------------------------------
            Dim RowInfo As New WebControls.TableRow
            '----------------------------------------------------------------------------------------------------------
            'CELLA ICONA DOCUMENTO  -------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------
            Dim CellIconaStato As New WebControls.TableCell
            ' Fixed-width cell that holds the invoice icon drawn by the CSS classes.
            CellIconaStato.Width = Unit.Pixel(60)

            Dim DivIconaDocumento As New HtmlControls.HtmlGenericControl("DIV")
            DivIconaDocumento.Attributes.Add("Class", "IconDiv FattureVendita")
            CellIconaStato.Controls.Add(DivIconaDocumento)

            RowInfo.Cells.Add(CellIconaStato)


            '----------------------------------------------------------------------------------------------------------
            'CELLA TIPO DOCUMENTO E STATO -------------------------------------------------------------------------------
            '----------------------------------------------------------------------------------------------------------
            Dim CellTipoStato As New WebControls.TableCell
            CellTipoStato.CssClass = "BlueCell"
            ' When a translation key is missing, the key itself is shown as the label. The same
            ' fallback is used for every label in this file.
            If Language.ContainsKey("intestazionefatturazione_elenco") Then
                CellTipoStato.Text = Language.Item("intestazionefatturazione_elenco")
            Else
                CellTipoStato.Text = "intestazionefatturazione_elenco"
            End If

            ' Concatenating with "" turns a missing request value (Nothing) into an empty string,
            ' so Trim does not fail when the parameter is absent.
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                If (Request("elemento") & "").Trim <> "" Then

                    CellTipoStato.Text &= "<br/>"
                    If Language.ContainsKey("elemento") Then
                        CellTipoStato.Text &= Language.Item("elemento") & ": "
                    Else
                        CellTipoStato.Text &= "elemento: "
                    End If
                    ' The element's name is read from an_enti by matching CODICE and returning
                    ' RAGIONE. Code and name are encoded together because the cell's Text is
                    ' emitted as markup.
                    CellTipoStato.Text &= Server.HtmlEncode(Request("elemento") & " - " & Utility.GetCodeValue(DBData, "an_enti", Request("elemento"), "CODICE", "RAGIONE"))

                    Dim AnagraficaElemento As FunzioniElementi.AnagraficaElementi = FunzioniElementi.PrelevaAnagraficaElementi(DBData, Request("elemento"))
                    ' An empty Codice means the element was not found. The exception message
                    ' carries the element code, and the catch below logs it.
                    If AnagraficaElemento.Codice = "" Then
                        Throw New Exception("er_PrelevaAnagraficaElementi_" & Request("elemento"))
                    End If

                    ' Url is extended before the financial parameters are checked, so
                    ' cliefattelemento is present even when no parameters are found.
                    Url &= "&cliefattelemento=" & AnagraficaElemento.ClienteFatturazione

                    CellTipoStato.Text &= "<br/>"
                    If Language.ContainsKey("clientefatturazione") Then
                        CellTipoStato.Text &= Language.Item("clientefatturazione") & ": "
                    Else
                        CellTipoStato.Text &= "clientefatturazione: "
                    End If
                    CellTipoStato.Text &= Server.HtmlEncode(AnagraficaElemento.ClienteFatturazione & " - " & Utility.GetCodeValue(DBData, "an_enti", AnagraficaElemento.ClienteFatturazione, "CODICE", "RAGIONE"))

                    Dim ParametriFinanziari As FunzioniElementi.ParametriFinanziari = FunzioniElementi.PrelevaAnagraficaParametriFinanziariDaElemento(DBData, AnagraficaElemento.ClienteFatturazione)
                    ' Only a positive Codice counts as found parameters. Otherwise
                    ' FattSingolaXClieSped keeps the caller's value, which is False.
                    If ParametriFinanziari.Codice > 0 Then
                        FattSingolaXClieSped = ParametriFinanziari.FattSingolaXClieSped
                    End If

                End If
            End If

            RowInfo.Cells.Add(CellTipoStato)

            '----------------------------------------------------------------------------------------------------------
            'AGGIUNGO TABELLA
            TableInfoElementi.Rows.Add(RowInfo)
            ' The heading table is added to the window before the caller adds the ScrollTable,
            ' which fixes their order on the page.
            Window.Controls.Add(TableInfoElementi)
        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the single header row. Which columns appear depends on the action and the five flags,
    ''' and their widths are percentages computed below. Returns Nothing if anything fails.
    ''' </summary>
    Private Function GeneraWindowFatturazione_Elenco_Header(ByVal OnClickPerButtonConferma As String, ByVal FattSingolaXModSped As Boolean, ByVal FattSingolaXModCons As Boolean, ByVal FattSingolaXScontoPag As Boolean, ByVal FattSingolaXBancaApp As Boolean, ByVal FattSingolaXBancaClie As Boolean) As WebControls.Table
        Try
            Dim Header As New WebControls.Label
            Dim CellaTestoLabel As New WebControls.TableCell
            Dim TableHeaderElementi As New WebControls.Table
            TableHeaderElementi.CssClass = "HeaderTable"
            TableHeaderElementi.Width = Unit.Percentage(100)
            Dim RowElementi As New WebControls.TableRow
            RowElementi.CssClass = "HeaderRow"

            '----------------------------------------------------------------
            'INSERIMENTO RIGA HEADER
            '----------------------------------------------------------------
            'CALCOLO DELLE PERCENTUALI
            Dim NumColonne As Integer = 4 ' "Doc," e "Data Registrz" e "Clifatt" e "AA/ND" fissi
            ' The column count sets the share of 36% given to each variable column. Example:
            ' centralized action with only ModSped and ScontoPag set gives 5 + 2 = 7 columns, so
            ' PercColAltro = 36 / 7 ≈ 5.14.
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then NumColonne = 5
            If FattSingolaXModCons Then NumColonne += 1 'se attivato il parametro FATTSINGOLAXMODCONS in GfeDemand allora aggiungo una colonna 
            If FattSingolaXModSped Then NumColonne += 1
            If FattSingolaXScontoPag Then NumColonne += 1
            If FattSingolaXBancaApp Then NumColonne += 1
            If FattSingolaXBancaClie Then NumColonne += 1
            ' PercColAltro is added to the width of every column except the 5% selection column
            ' and the 3% empty column.
            Dim PercColAltro As Decimal = 36 / NumColonne
            Dim PercColumnStato As Decimal = 16
            Dim PercColumnMorose As Decimal = 8

            '''' DEVO PREVEDERE DI RIDIMENZIONARE LE WIDTH IN BASE ALLE PRESENZE/ASSENZE
            Dim NumColDaDividerePerColSconto As Integer = 1
            ' PercColumnStato (16, or 10 for the centralized action) is split among pag and the
            ' optional columns. The divisor starts at 1 and gains 1 per flag. PercColumnMorose (8)
            ' is used only by the scpag column.
            Dim NumColDaDividerePerColMorose As Integer = 1
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then PercColumnStato = 10
            If FattSingolaXModCons Then NumColDaDividerePerColSconto += 1 'se attivato il parametro FATTSINGOLAXMODCONS in GfeDemand allora aggiorno la percentuale della colonna ad esso relativa
            If FattSingolaXModSped Then NumColDaDividerePerColSconto += 1 'se attivato il parametro FATTSINGOLAXMODSPED in GfeDemand allora aggiorno la percentuale della colonna ad esso relativa
            If FattSingolaXBancaApp Then NumColDaDividerePerColSconto += 1
            If FattSingolaXBancaClie Then NumColDaDividerePerColSconto += 1
            If FattSingolaXScontoPag Then
                NumColDaDividerePerColSconto += 1 'se attivato il parametro FATTSINGOLAXSCONTOPAG in GfeDemand allora aggiorno la percentuale della colonna ad esso relativa
                ' This reads the divisor after all five flag checks, including the increment on
                ' the line above, so moving this block earlier changes the result. Example with
                ' only ScontoPag set: the Sconto divisor is 2 and the Morose divisor is 1 + 1 + 2
                ' = 4, so scpag gets 8 / 4 = 2% plus PercColAltro.
                NumColDaDividerePerColMorose += 1 + NumColDaDividerePerColSconto 'se attivato il parametro FATTSINGOLAXSCONTOPAG in GfeDemand allora aggiorno la percentuale della colonna ad esso relativa anche nella colonna "Morose"
            End If
            ' Example with all five flags on a non-centralized action: 16 / 6 ≈ 2.67 for Stato,
            ' and 8 / (1 + 1 + 6) = 1 for Morose.
            PercColumnStato = PercColumnStato / NumColDaDividerePerColSconto
            PercColumnMorose = PercColumnMorose / NumColDaDividerePerColMorose

            ' The centralized action starts the row with an extra column of 16% plus PercColAltro.
            ' It gets a label only when tipoelemento is consorzio; otherwise the header cell is
            ' blank.
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                Dim HeaderCellaCliente As New WebControls.TableHeaderCell
                HeaderCellaCliente.Width = Unit.Percentage(16 + PercColAltro)
                HeaderCellaCliente.VerticalAlign = WebControls.VerticalAlign.Middle
                If (Request("tipoelemento") & "").Trim = "consorzio" Then
                    If Language.ContainsKey("consorzio") Then
                        HeaderCellaCliente.Text = Language.Item("consorzio")
                    Else
                        HeaderCellaCliente.Text = "consorzio"
                    End If
                End If
                RowElementi.Cells.Add(HeaderCellaCliente)
            End If

            Dim HeaderCellaClie As New WebControls.TableHeaderCell
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                ' The billing-client column is 18% plus PercColAltro for the centralized action
                ' and 16% plus PercColAltro otherwise.
                HeaderCellaClie.Width = Unit.Percentage(18 + PercColAltro)
            Else
                HeaderCellaClie.Width = Unit.Percentage(16 + PercColAltro)
            End If
            HeaderCellaClie.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("clfatt") Then
                HeaderCellaClie.Text = Language.Item("clfatt")
            Else
                HeaderCellaClie.Text = "clfatt"
            End If
            RowElementi.Cells.Add(HeaderCellaClie)

            Dim HeaderCellaCaus As New WebControls.TableHeaderCell
            HeaderCellaCaus.Width = Unit.Percentage(10 + PercColAltro)
            HeaderCellaCaus.VerticalAlign = WebControls.VerticalAlign.Middle
            If Language.ContainsKey("causale") Then
                HeaderCellaCaus.Text = Language.Item("causale")
            Else
                HeaderCellaCaus.Text = "causale"
            End If
            RowElementi.Cells.Add(HeaderCellaCaus)

            Dim HeaderCellaPag As New WebControls.TableHeaderCell
            ' pag shares the split PercColumnStato with the optional columns. The tooltip repeats
            ' the text, because textTruncate can cut the label short.
            HeaderCellaPag.Width = Unit.Percentage(PercColumnStato + PercColAltro)
            HeaderCellaPag.VerticalAlign = WebControls.VerticalAlign.Middle
            HeaderCellaPag.CssClass = "textTruncate"
            If Language.ContainsKey("pag") Then
                HeaderCellaPag.Text = Language.Item("pag")
            Else
                HeaderCellaPag.Text = "pag"
            End If
            HeaderCellaPag.ToolTip = HeaderCellaPag.Text
            RowElementi.Cells.Add(HeaderCellaPag)

            ' LA COLONNA DEL CONSIGNEE DEVE APPARIRE SOLO SE ATTIVATO IL PARAMETRO GFEDEMAND!
            If FattSingolaXModSped Then
                ' Optional columns are appended in a fixed order: sped, cons, scpag, bapp, bclie.
                ' Each appears only when its flag is set.
                Dim HeaderCellaSped As New WebControls.TableHeaderCell
                HeaderCellaSped.Width = Unit.Percentage(PercColumnStato + PercColAltro)
                HeaderCellaSped.VerticalAlign = WebControls.VerticalAlign.Middle
                HeaderCellaSped.CssClass = "textTruncate"
                If Language.ContainsKey("sped") Then
                    HeaderCellaSped.Text = Language.Item("sped")
                Else
                    HeaderCellaSped.Text = "sped"
                End If
                HeaderCellaSped.ToolTip = HeaderCellaSped.Text
                RowElementi.Cells.Add(HeaderCellaSped)
            End If

            ' LA COLONNA DEL CONSEGNEE DEVE APPARIRE SOLO SE ATTIVATO IL PARAMETRO GFEDEMAND!
            If FattSingolaXModCons Then
                Dim HeaderCellaCons As New WebControls.TableHeaderCell
                HeaderCellaCons.Width = Unit.Percentage(PercColumnStato + PercColAltro)
                HeaderCellaCons.VerticalAlign = WebControls.VerticalAlign.Middle
                HeaderCellaCons.CssClass = "textTruncate"
                If Language.ContainsKey("cons") Then
                    HeaderCellaCons.Text = Language.Item("cons")
                Else
                    HeaderCellaCons.Text = "cons"
                End If
                HeaderCellaCons.ToolTip = HeaderCellaCons.Text
                RowElementi.Cells.Add(HeaderCellaCons)
            End If

            ' LA COLONNA DELLO SCONTO PAGAMENTO DEVE APPARIRE SOLO SE ATTIVATO IL PARAMETRO GFEDEMAND!
            If FattSingolaXScontoPag Then
                Dim HeaderCellaMorosa As New WebControls.TableHeaderCell
                ' scpag is the only optional column sized from PercColumnMorose. It shows a short
                ' label and uses the full term as its tooltip.
                HeaderCellaMorosa.Width = Unit.Percentage(PercColumnMorose + PercColAltro)
                HeaderCellaMorosa.VerticalAlign = WebControls.VerticalAlign.Middle
                HeaderCellaMorosa.CssClass = "textTruncate"
                If Language.ContainsKey("scpag") Then
                    HeaderCellaMorosa.Text = Language.Item("scpag")
                Else
                    HeaderCellaMorosa.Text = "scpag"
                End If
                If Language.ContainsKey("scontopagamento") Then
                    HeaderCellaMorosa.ToolTip = Language.Item("scontopagamento")
                Else
                    HeaderCellaMorosa.ToolTip = "scontopagamento"
                End If
                RowElementi.Cells.Add(HeaderCellaMorosa)
            End If

            If FattSingolaXBancaApp Then
                Dim HeaderCellaBAPP As New WebControls.TableHeaderCell
                HeaderCellaBAPP.Width = Unit.Percentage(PercColumnStato + PercColAltro)
                HeaderCellaBAPP.VerticalAlign = WebControls.VerticalAlign.Middle
                HeaderCellaBAPP.CssClass = "textTruncate"
                If Language.ContainsKey("bapp") Then
                    HeaderCellaBAPP.Text = Language.Item("bapp")
                Else
                    HeaderCellaBAPP.Text = "bapp"
                End If
                If Language.ContainsKey("bancaappoggio") Then
                    HeaderCellaBAPP.ToolTip = Language.Item("bancaappoggio")
                Else
                    HeaderCellaBAPP.ToolTip = "bancaappoggio"
                End If
                RowElementi.Cells.Add(HeaderCellaBAPP)
            End If

            If FattSingolaXBancaClie Then
                Dim HeaderCellaBancaClie As New WebControls.TableHeaderCell
                HeaderCellaBancaClie.Width = Unit.Percentage(PercColumnStato + PercColAltro)
                HeaderCellaBancaClie.VerticalAlign = WebControls.VerticalAlign.Middle
                HeaderCellaBancaClie.CssClass = "textTruncate"
                If Language.ContainsKey("bclie") Then
                    HeaderCellaBancaClie.Text = Language.Item("bclie")
                Else
                    HeaderCellaBancaClie.Text = "bclie"
                End If
                If Language.ContainsKey("bancacliente") Then
                    HeaderCellaBancaClie.ToolTip = Language.Item("bancacliente")
                Else
                    HeaderCellaBancaClie.ToolTip = "bancacliente"
                End If
                RowElementi.Cells.Add(HeaderCellaBancaClie)
            End If

            ' The last data column depends on the action: modpaggruppo for the centralized action,
            ' clsped for fatturazionedimassa, and none for any other action.
            If (Request("azione") & "").Trim = "fatturazionecentralizzata" Then
                Dim HeaderCellaModPagGruppoConsorzio As New WebControls.TableHeaderCell
                HeaderCellaModPagGruppoConsorzio.Width = Unit.Percentage(12 + PercColAltro)
                HeaderCellaModPagGruppoConsorzio.VerticalAlign = WebControls.VerticalAlign.Middle
                If Language.ContainsKey("modpaggruppo") Then
                    HeaderCellaModPagGruppoConsorzio.Text = Language.Item("modpaggruppo")
                Else
                    HeaderCellaModPagGruppoConsorzio.Text = "modpaggruppo"
                End If
                RowElementi.Cells.Add(HeaderCellaModPagGruppoConsorzio)
            ElseIf (Request("azione") & "").Trim = "fatturazionedimassa" Then
                Dim HeaderCellaClienteSpedizione As New WebControls.TableHeaderCell
                HeaderCellaClienteSpedizione.Width = Unit.Percentage(12 + PercColAltro)
                HeaderCellaClienteSpedizione.VerticalAlign = WebControls.VerticalAlign.Middle
                If Language.ContainsKey("clsped") Then
                    HeaderCellaClienteSpedizione.Text = Language.Item("clsped")
                Else
                    HeaderCellaClienteSpedizione.Text = "clsped"
                End If
                RowElementi.Cells.Add(HeaderCellaClienteSpedizione)
            End If

            Dim HeaderCellaSeleziona As New WebControls.TableHeaderCell
            ' The selection column holds the check-all and uncheck-all buttons at 5% width.
            HeaderCellaSeleziona.Width = Unit.Percentage(5)
            HeaderCellaSeleziona.VerticalAlign = WebControls.VerticalAlign.Middle

            'creo button per tutte
            Dim ButtonCheckAll As New HtmlControls.HtmlInputButton
            ' Ticks every 'elementi' checkbox in this control's TableElementi, then runs the
            ' shared script so the Conferma button's state follows the new selection.
            ButtonCheckAll.Attributes.Add("onclick", "CheckboxSelection(true,'" & Me.ClientID & "_TableElementi','elementi','EQU'); " & OnClickPerButtonConferma)
            ButtonCheckAll.Attributes.Add("class", "ButtonCheck")
            HeaderCellaSeleziona.Controls.Add(ButtonCheckAll)

            'creo button per nessuna
            Dim ButtonUnCheckAll As New HtmlControls.HtmlInputButton
            ' Same as check-all but clears every checkbox, which leads the shared script to
            ' disable Conferma.
            ButtonUnCheckAll.Attributes.Add("onclick", "CheckboxSelection(false,'" & Me.ClientID & "_TableElementi','elementi','EQU'); " & OnClickPerButtonConferma)
            ButtonUnCheckAll.Attributes.Add("class", "ButtonUncheck")
            HeaderCellaSeleziona.Controls.Add(ButtonUnCheckAll)

            RowElementi.Cells.Add(HeaderCellaSeleziona)

            Dim HeaderCellaVuota As New WebControls.TableHeaderCell
            ' An empty trailing header column of 3% width.
            HeaderCellaVuota.Width = Unit.Percentage(3)
            HeaderCellaVuota.VerticalAlign = WebControls.VerticalAlign.Middle
            RowElementi.Cells.Add(HeaderCellaVuota)

            TableHeaderElementi.Rows.Add(RowElementi)

            Return TableHeaderElementi

        Catch Err As Exception
            Utility.LogRecord(Err, Login.Utente)
            ' On error the caller assigns Nothing to ScrollTable.Header.
            Return Nothing
        End Try
    End Function

#End Region

#End Region


End Class
