' Builds the popup forms for recording a component withdrawal against a production order and for
' moving quantities, and handles the insert and delete actions posted back from those forms. The
' footer table's confirm button posts the action inserisciprelievocomponente through AjaxExecute,
' carrying the origin warehouse and quantity read from the page when the button is clicked.
' InserisciPrelievoComponente then writes the stock movements and updates the committed quantity
' inside one transaction, and EliminaPrelievoComponente reverses both. After a successful commit,
' each action rebuilds the withdrawal window through GeneraWindowGestionePrelievoComponente. The
' movimenta-quantità window reloads the order table when it is closed.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan.TelnoVan
Imports ControlliGrafici
Imports OnBarcode.Barcode
Imports System.IO.Compression
Imports ExcelMaker.ExcelMaker
Imports ReportWriter.BusinessObjects
Imports PopUpRicerca.PopupRicerca
Imports PWKernel.FunzioniClienti

Partial Public Class OperazioniOrdine
    Inherits System.Web.UI.UserControl

#Region "Gestione Componenti Ordine"

    ''' <summary>
    ''' Returns a five-column table holding a spacer row, a prompt row, an input row and a button
    ''' row. If any exception occurs, it logs it and returns Nothing, so callers must handle a
    ''' missing footer.
    ''' </summary>
    Private Function GeneraWindowGestionePrelievoComponente_Tabella_Footer(ByRef DBData As OdbcConnection, ByVal Componente As FunzioniOrdiniProduzione.DistintaOrdine) As Table
        Try
            Dim TableFooter As New Table
            TableFooter.CssClass = "WhiteTable"
            TableFooter.Width = Unit.Percentage(100)
            Dim MyRow As TableRow
            Dim MyCell As TableCell
            MyRow = New TableRow
            MyCell = New TableCell
            ' Spans all five cells of the input row below: warehouse label, warehouse lookup,
            ' quantity label, quantity box and an empty 50px spacer.
            MyCell.ColumnSpan = 5
            MyCell.Text = "&nbsp;"
            MyRow.Cells.Add(MyCell)
            TableFooter.Rows.Add(MyRow)
            MyRow = New TableRow
            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            MyCell.ColumnSpan = 5
            ' When no translation exists for a key, the key itself is shown. Every label in this
            ' region follows this pattern.
            If Language.ContainsKey("inseriscilaquantitadelnuovoprelievo") = True Then
                MyCell.Text = Language.Item("inseriscilaquantitadelnuovoprelievo")
            Else
                MyCell.Text = "inseriscilaquantitadelnuovoprelievo"
            End If
            MyRow.Cells.Add(MyCell)
            TableFooter.Rows.Add(MyRow)
            MyRow = New TableRow
            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Pixel(200)
            If Language.ContainsKey("magazzinoorigine") = True Then
                MyCell.Text = Language.Item("magazzinoorigine")
            Else
                MyCell.Text = "magazzinoorigine"
            End If
            MyRow.Cells.Add(MyCell)
            MyCell = New TableCell
            MyCell.Width = Unit.Pixel(300)
            MyCell.CssClass = "BlueCell"
            ' The lookup searches an_magazzini and renders its results into this control's
            ' Container4 and Container5 divs. The confirm button's script reads the chosen code
            ' from Me.ClientID & "_RicercaMagazzino_Hidden", so the "RicercaMagazzino" ID and that
            ' string must change together.
            Dim RicercaMagazzinoOrigine As New PopUpRicerca.PopupRicerca(Login, "RicercaMagazzino", "an_magazzini", Me.ClientID & "_Container4", Login.DBAziendaString, Me.Application, Me.ClientID & "_Container5", False)
            RicercaMagazzinoOrigine.Width = Unit.Percentage(80)
            ' A posted value takes precedence over the component's own warehouse, so redrawing
            ' after a post keeps the user's choice. For example, a component stored with warehouse
            ' "A" and a request carrying magazzinoorigine "B" shows "B".
            If (Request("magazzinoorigine") & "").Trim <> "" Then
                RicercaMagazzinoOrigine.Value = Request("magazzinoorigine")
            Else
                RicercaMagazzinoOrigine.Value = Componente.Magazzino
            End If
            MyCell.Controls.Add(RicercaMagazzinoOrigine)
            MyRow.Cells.Add(MyCell)
            MyCell = New TableCell
            MyCell.CssClass = "BlueCell"
            MyCell.Width = Unit.Pixel(150)
            If Language.ContainsKey("quantita") = True Then
                MyCell.Text = Language.Item("quantita")
            Else
                MyCell.Text = "quantita"
            End If
            MyRow.Cells.Add(MyCell)
            MyCell = New TableCell
            MyCell.Width = Unit.Pixel(200)
            Dim TextBox1 As New TextBox
            ' The onclick script reads this box as Me.ClientID & "_TextQuantita", so the ID must
            ' stay in step with that string.
            TextBox1.ID = "TextQuantita"
            TextBox1.CssClass = "InputWhite"
            TextBox1.Width = Unit.Percentage(80)
            ' Filters typing on the client so that the box accepts decimal values only. The server
            ' still parses the text again on insert.
            TextBox1.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
            If (Request("quantita") & "").Trim <> "" Then
                TextBox1.Text = Request("quantita")
            End If
            MyCell.Controls.Add(TextBox1)
            MyRow.Cells.Add(MyCell)
            MyCell = New TableCell
            MyCell.Width = Unit.Pixel(50)
            MyRow.Cells.Add(MyCell)
            TableFooter.Rows.Add(MyRow)
            MyRow = New TableRow
            MyCell = New TableCell
            MyCell.ColumnSpan = 5
            MyCell.HorizontalAlign = WebControls.HorizontalAlign.Right
            Dim BottoneConferma As New HtmlControls.HtmlInputButton
            BottoneConferma.Attributes.Add("class", "ButtonBlue")
            If Language.ContainsKey("inserisciprelievo") = True Then
                BottoneConferma.Value = Language.Item("inserisciprelievo")
            Else
                BottoneConferma.Value = "inserisciprelievo"
            End If
            Dim StringaComando As String
            ' Request values are JavaScript-encoded because the whole command ends up inside a
            ' single-quoted literal in the onclick attribute.
            StringaComando = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            StringaComando &= "&page=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("page"))
            StringaComando &= "&azione=inserisciprelievocomponente"
            StringaComando &= "&chiavecomponente=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiavecomponente"))
            ' The "'+ ... +'" pieces close and reopen that JavaScript literal. The browser
            ' therefore concatenates the URI-encoded field values as they are at click time, not
            ' at render time.
            StringaComando &= "&magazzinoorigine='+ encodeURIComponent($('" & Me.ClientID & "_RicercaMagazzino_Hidden').value)+'"
            StringaComando &= "&quantita='+ encodeURIComponent($('" & Me.ClientID & "_TextQuantita').value)+'"
            GeneraUrl(StringaComando, True, True, False)
            ' Keyboard handling for the window and its toolbar is switched off before the POST,
            ' which replaces the content of the container named by the container2 request value.
            BottoneConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowgestioneprelievocomponente');DeActivateFunctionKeyList('toolwindowgestioneprelievocomponente');AjaxExecute('" & StringaComando & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST','windowgestioneprelievocomponente');")
            MyCell.Controls.Add(BottoneConferma)
            MyRow.Cells.Add(MyCell)
            TableFooter.Rows.Add(MyRow)
            Return TableFooter
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns an empty string when the request is valid, an "at_" key naming the first missing or
    ''' invalid field, or "er_ControllaDatiInserisciPrelievoComponente" if an exception occurs, for
    ''' instance when the quantity is not a number. The checks run in order: transit parameter, then
    ''' origin warehouse, then quantity. The quantity is checked only when the origin differs from
    ''' the transit warehouse. Examples: transit "TR", origin "TR" and an empty quantity gives "";
    ''' origin "M1" with quantity "0" gives "at_quantita".
    ''' </summary>
    Private Function ControllaDatiInserisciPrelievoComponente() As String
        Try
            Dim MagazzinoTransitoProd As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") = True AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                MagazzinoTransitoProd = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Return "at_magazzinotransitoproduzione"
            End If
            If (Request("magazzinoorigine") & "").Trim = "" Then
                Return "at_magazzinoorigine"
            End If
            If MagazzinoTransitoProd <> (Request("magazzinoorigine") & "").Trim Then
                If (Request("quantita") & "").Trim = "" OrElse Decimal.Parse(Request("quantita")) <= 0 Then
                    Return "at_quantita"
                End If
            End If
            Return ""
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return "er_ControllaDatiInserisciPrelievoComponente"
        End Try
    End Function
    ''' <summary>
    ''' Opens two connections on the same company database, and only DBData carries the transaction;
    ''' ConnessioneBELU is passed as an extra connection to the movement inserts. Every failed check
    ''' throws an exception with an "er_" key, which rolls back the transaction and is logged, and
    ''' the window is then not redrawn.
    ''' </summary>
    Private Sub InserisciPrelievoComponente()
        Dim DBData As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing

        Dim ConnessioneBELU As New OdbcConnection
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Transazione = DBData.BeginTransaction
            ConnessioneBELU.ConnectionString = Login.DBAziendaString
            ConnessioneBELU.Open()
            ' A component key that is zero or below means the component row was not found, and the
            ' whole operation stops.
            Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = FunzioniOrdiniProduzione.RecuperaDistinta(DBData, Transazione, Request("chiavecomponente"))
            If RigaDistinta.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta_" & Request("chiavecomponente"))
            End If
            Dim MagazzinoTransitoProd As String = ""
            If Login.ParametriAziendali.ContainsKey("MAGAZZINOTRANSITOPRODUZIONE") = True AndAlso (Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE") & "").trim <> "" Then
                MagazzinoTransitoProd = Login.ParametriAziendali("MAGAZZINOTRANSITOPRODUZIONE")
            Else
                Throw New Exception("er_MAGAZZINOTRANSITOPRODUZIONE")
            End If
            Dim Quantita As Decimal = 0
            If (Request("quantita") & "").Trim <> "" Then
                ' Commas are replaced by dots before parsing with FormatoDecimali. An empty field
                ' leaves Quantita at 0.
                Quantita = Decimal.Parse(Request("quantita").Replace(",", "."), FormatoDecimali)
            End If
            ' Stock movements are written only when the component's warehouse is not the transit
            ' warehouse. Otherwise only the committed-quantity update below runs, with whatever
            ' quantity was posted, including 0.
            If RigaDistinta.Magazzino <> MagazzinoTransitoProd Then
                If Quantita <= 0 Then
                    Throw New Exception("er_quantita_" & Quantita)
                End If
                ' Both the transit warehouse and the posted origin warehouse must resolve to a
                ' record with a non-blank Codice before any movement is written.
                Dim ObjMagaTransitoProd As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, Transazione, MagazzinoTransitoProd)
                If (ObjMagaTransitoProd.Codice & "").trim = "" Then
                    Throw New Exception("er_objMagaTransitoProd_")
                End If
                Dim ObjMagaOri As FunzioniMagazzino.Magazzino = FunzioniMagazzino.RecuperaInformazioniMazzino(DBData, Transazione, Request("magazzinoorigine"))
                If (ObjMagaOri.Codice & "").trim = "" Then
                    Throw New Exception("er_objMagaOri_" & Request("magazzinoorigine"))
                End If
                Dim RigaComm As FunzioniOrdiniProduzione.OrdineProduzione = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(DBData, Transazione, RigaDistinta.ChiaveOrdine, False, FunzioniCommenti.ModalitaRestituzioneNota.NonDefinita)
                If RigaComm.Chiave <= 0 Then
                    Throw New Exception("er_RecuperaRigaOrdineProduzione")
                End If
                ' The first movement uses the PrelievoDaMagazzinoPerProduzione behaviour on the
                ' origin warehouse. Its date is today as an integer of the form yyyyMMdd, and it
                ' is tied to the order's key, number, date and commessa, to the component's detail
                ' row and to the origin's default production location.
                Dim Movimento1 As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(ConnessioneBELU, DBData, Transazione, ObjMagaOri, RigaDistinta.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.PrelievoDaMagazzinoPerProduzione, RigaDistinta.UnitaMisura, Quantita, 0, Integer.Parse(Date.Now.ToString("yyyyMMdd")), "", "", 0, 0, "", 0, TipoDDT.Generico, RigaComm.Chiave, 0, RigaComm.NumeroOrdine, RigaComm.DataOrdine, TipoOrdine.OrdineDiProduzione, 0, 0, TipoFattura.NonDefinita, "", 0, RigaComm.CodiceCommessa, 0, 0, "", 0, 0, 0, 0, "", RigaDistinta.Magazzino, ObjMagaOri.UbicazioneDefaultProduzione, RigaDistinta.ChiaveDettaglioRigaCommessa)
                If Movimento1 <= 0 Then
                    Throw New Exception("er_ InserisciMovimentoMagazzinoConComportamentoCausale")
                End If
                ' The second movement, with the same product, unit and quantity, uses
                ' CaricoInMagazzNeiRiordini on the transit warehouse and receives Movimento1 among
                ' its arguments. Each insert must return a positive key.
                Dim Movimento2 As Integer = FunzioniMagazzino.InserisciMovimentoMagazzinoConComportamentoCausale(ConnessioneBELU, DBData, Transazione, ObjMagaTransitoProd, RigaDistinta.CodiceProdotto, FunzioniMagazzino.ComportamentoCausale.CaricoInMagazzNeiRiordini, RigaDistinta.UnitaMisura, Quantita, 0, Integer.Parse(Date.Now.ToString("yyyyMMdd")), "", "", 0, 0, "", 0, TipoDDT.Generico, RigaComm.Chiave, 0, RigaComm.NumeroOrdine, RigaComm.DataOrdine, TipoOrdine.OrdineDiProduzione, 0, 0, TipoFattura.NonDefinita, "", 0, RigaComm.CodiceCommessa, 0, Movimento1, "", 0, 0, 0, 0, "", RigaDistinta.Magazzino, ObjMagaTransitoProd.UbicazioneDefaultProduzione, RigaDistinta.ChiaveDettaglioRigaCommessa)
                If Movimento2 <= 0 Then
                    Throw New Exception("er_ InserisciMovimentoMagazzinoConComportamentoCausale")
                End If
                ' SetFlag is applied to the dt_maga_mov row Movimento2 for CHIAVEMOVIMENTOORIGINE,
                ' with "CHIAVE=" & Movimento1 as the extra field. Any result other than 1 discards
                ' both movements through the rollback.
                Dim CampiCompAdd As New Specialized.StringCollection
                CampiCompAdd.Add("CHIAVE=" & Movimento1)
                If Utility.SetFlag(DBData, Transazione, "dt_maga_mov", Movimento2, "CHIAVEMOVIMENTOORIGINE", CampiCompAdd) <> 1 Then
                    Throw New Exception("er_CHIAVEMOVIMENTOORIGINE")
                End If
            End If
            ' Adds Quantita to the component's committed quantity. EliminaPrelievoComponente
            ' applies the negated movement quantity through the same call.
            If FunzioniOrdiniProduzione.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBData, Transazione, RigaDistinta.Chiave, Quantita) = False Then
                Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & Quantita)
            End If
            ' The window is rebuilt only after the commit, so the list it shows includes the new
            ' withdrawal.
            Transazione.Commit()
            DBData.Close()
            ConnessioneBELU.Close()
            GeneraWindowGestionePrelievoComponente()
        Catch ex As Exception
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' The finally block closes whichever connections are still open, including when an
            ' exception was thrown before the explicit Close calls.
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
            If ConnessioneBELU.State <> ConnectionState.Closed Then
                ConnessioneBELU.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Reverses one withdrawal within a single transaction. It subtracts the movement's quantity
    ''' from the component's committed quantity, then deletes the movement named by the
    ''' chiavemovimento request value. For example, a movement of 5 changes the committed quantity
    ''' by -5.
    ''' </summary>
    Private Sub EliminaPrelievoComponente()
        Dim DBData As New OdbcConnection
        Dim Transazione As OdbcTransaction = Nothing
        Try
            DBData.ConnectionString = Login.DBAziendaString
            DBData.Open()
            Transazione = DBData.BeginTransaction
            Dim RigaDistinta As FunzioniOrdiniProduzione.DistintaOrdine = FunzioniOrdiniProduzione.RecuperaDistinta(DBData, Transazione, Request("chiavecomponente"))
            If RigaDistinta.Chiave <= 0 Then
                Throw New Exception("er_RecuperaDistinta_" & Request("chiavecomponente"))
            End If
            ' A movement key that is zero or below means the movement was not found, and nothing
            ' is changed.
            Dim Movimento As FunzioniMagazzino.MovimentoMagazzino = FunzioniMagazzino.RecuperaMovimentoMagazzino(DBData, Transazione, Request("chiavemovimento"))
            If Movimento.Chiave <= 0 Then
                Throw New Exception("er_RecuperaMovimentoMagazzino_" & Request("chiavemovimento"))
            End If
            If FunzioniOrdiniProduzione.AggiornaQuantitaImpegnataDistintaOrdnieProduzione(DBData, Transazione, RigaDistinta.Chiave, Decimal.Negate(Movimento.Quantita)) = False Then
                Throw New Exception("er_AggiornaQuantitaImpegnataDistintaOrdnieProduzione_" & RigaDistinta.Chiave)
            End If
            ' The committed quantity is adjusted before the delete, so the movement's Quantita is
            ' read while the movement still exists. Both steps commit or roll back together.
            If FunzioniMagazzino.EliminaMovimentoMagazzino(DBData, Transazione, Movimento.Chiave, True, True) = False Then
                Throw New Exception("er_EliminaMovimentoMagazzino_" & Request("chiavemovimento"))
            End If
            Transazione.Commit()
            DBData.Close()
            GeneraWindowGestionePrelievoComponente()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            If Not Transazione Is Nothing Then
                Transazione.Rollback()
            End If
        Finally
            If DBData.State <> ConnectionState.Closed Then
                DBData.Close()
            End If
        End Try
    End Sub

#End Region
#Region "Movimenta Quantità"
    ''' <summary>
    ''' Builds a 600x300 window. Closing it switches off its keyboard lists and reloads page 6's
    ''' caricatabella action for the chiaveordine request value into container1.
    ''' </summary>
    Private Sub GeneraWindowMovimentaQuantita()
        Try
            Dim MyWindow As New WebWindow.WebWindow(Login, "windowmovimentaquantita", True, Request("container2"))

            If Language.ContainsKey("movimentaquantita") Then
                MyWindow.Title = Language.Item("movimentaquantita")
            Else
                MyWindow.Title = "movimentaquantita"
            End If


            MyWindow.Width = 600
            MyWindow.Height = 300
            GeneraWindowMovimentaQuantita_Tabella(MyWindow)
            MyWindow.OnCloseWindow = "DeActivateActionKeyList('windowmovimentaquantita');DeActivateFunctionKeyList('toolwindowmovimentaquantita');"

            Dim StringaComando As String = "app=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("app"))
            StringaComando &= "&page=6"
            StringaComando &= "&azione=caricatabella"
            StringaComando &= "&chiaveordine=" & System.Web.HttpUtility.JavaScriptStringEncode(Request("chiaveordine"))
            GeneraUrl(StringaComando, True, True, False)
            ' Appended to the close script so the order table is refreshed only after the keyboard
            ' lists have been switched off.
            MyWindow.OnCloseWindow &= "AjaxExecute('" & StringaComando & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container1")) & "','POST');"

            Me.Controls.Add(MyWindow)

            Dim KeyAct As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' The Enter key triggers the element Me.ClientID & "_ButtonConferma", which has to
            ' exist in the table built by GeneraWindowMovimentaQuantita_Tabella for Enter to have
            ' any effect.
            KeyAct.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim ActKeys As New ControlliGrafici.KeyboardManager(Login, KeyAct, "windowmovimentaquantita")
            Me.Controls.Add(ActKeys)

            Dim ActFuncKeys As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindowmovimentaquantita")
            Me.Controls.Add(ActFuncKeys)

            ' Container4 and Container5 are added as empty divs. They match the container IDs
            ' passed to the warehouse lookup in the withdrawal footer.
            Dim MyDiv As New HtmlControls.HtmlGenericControl("DIV")
            MyDiv.ID = "Container4"
            Me.Controls.Add(MyDiv)

            MyDiv = New HtmlControls.HtmlGenericControl("DIV")
            MyDiv.ID = "Container5"
            Me.Controls.Add(MyDiv)
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub
#End Region
End Class
