' Builds parts of an ASP.NET web table that shows the components of a production order's bill of
' materials: detail rows listing the lots each component was drawn from, and an action cell with a
' pop-up menu or a selection checkbox. StampaTabellaDistinta_Dati_DettagliLotti reads a
' component's withdrawals twice, once for normal withdrawals and once for returns, groups them by
' lot and hands each lot's total to StampaTabellaDistinta_Dati_DettagliLotti_Dati, which appends
' one row to the shared Table. StampaTabellaDistinta_Dati_CascadeMenu reads the request action,
' the order state and the parameter, function and module lists to decide which menu items to
' offer. Each menu item runs an AjaxExecute call into the container named by the request's
' container2. Each method catches its own exceptions and logs them with the current user, so a
' failure leaves the table partly built rather than stopping the page.
Imports PWKernel.FunzioniControlloQualita
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports PWKernel.FunzioniAnagrafiche
Imports PWKernel.FunzioniProdotti
Imports PWKernel.FunzioniFatture
Imports TelnoVan
Imports PWKernel
Imports Siberix.ReportWriter
Imports System.Data.Odbc
Imports ExcelMaker
Imports ControlliGrafici.CascadeMenu
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports OnBarcode.Barcode
Imports System.Web.HttpServerUtility
Imports System.Linq
Imports PWKernel.FunzioniStampaEtichette

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Variabili"
#End Region

#Region "Codice"


#End Region

#Region "Controlli HTML"
#Region "Comuni"
    ''' <summary>
    ''' Appends one lot row per distinct lot to Table for a component, normal withdrawals first and
    ''' return withdrawals after, so return rows always follow the normal ones for the same
    ''' component. The two halves are independent blocks with the same shape; an exception in the
    ''' first half skips the second, because both share one Try.
    ''' </summary>
    Private Sub StampaTabellaDistinta_Dati_DettagliLotti(ByRef DBData As OdbcConnection, _
                               ByRef Table As Table, _
                               ByVal ObjComponente As DistintaOrdine, _
                               ByVal MagazzinoTransitoProd As String)
        Try
            Dim ListaPrelievi As ArrayList

            ' The last argument is passed as 0 here and in the return query.
            ListaPrelievi = FunzioniControlloQualita.RecuperaPrelievi(DBData, _
                                                                       TipoDestinazionePrelievo.RigaComponenteDistintaOrdine, _
                                        ObjComponente.Chiave, _
                                        MagazzinoTransitoProd, 0)
            ' A Nothing list is treated as a read failure, unlike an empty list, which just
            ' produces no rows; the message carries the component key and destination type for the
            ' log.
            If ListaPrelievi Is Nothing Then Throw New Exception("er_RecuperaPrelievi_" & ObjComponente.Chiave & "_" & TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
            If ListaPrelievi.Count > 0 Then
                Dim ObjPrelievo As Prelievo
                Dim ObjLotto As GiacenzaLotto
                ' Maps each lot object to the summed quantity withdrawn from it. For example,
                ' withdrawals of 3 and 2 from one lot give a single entry of 5, shown as one row
                ' "5.00" instead of two rows.
                Dim LottiPrelievi As New Hashtable

                For Each Prelievo In ListaPrelievi
                    ObjPrelievo = DirectCast(Prelievo, Prelievo)
                    ' Each withdrawal costs one extra lot lookup on the connection; a lot with key
                    ' 0 or below aborts the whole method through the Catch.
                    ObjLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, ObjPrelievo.ChiaveLottoPrelievo)
                    If ObjLotto.Chiave <= 0 Then Throw New Exception("er_RecuraGiacenzaLotto")
                    ' Grouping relies on how GiacenzaLotto behaves as a Hashtable key, so two
                    ' withdrawals merge only when their lot objects compare equal under that
                    ' type's own equality.
                    If Not LottiPrelievi.ContainsKey(ObjLotto) Then
                        LottiPrelievi.Add(ObjLotto, ObjPrelievo.Quantita)
                    Else
                        ' The stored value is an Object, so this addition is resolved late-bound
                        ' on the boxed quantity.
                        LottiPrelievi(ObjLotto) += ObjPrelievo.Quantita
                    End If
                Next
                ' Hashtable enumeration order is not defined, so lot rows may not appear in the
                ' order the withdrawals were returned.
                For Each LottoPrelievo In LottiPrelievi
                    ObjLotto = DirectCast(LottoPrelievo.key, GiacenzaLotto)
                    If ObjLotto.Chiave <= 0 Then Throw New Exception("er_LottiPrelieviProdEffettivi")
                    ' The summed value is converted back to Decimal before it is formatted in the
                    ' row.
                    Dim ObjQuantitaLotto As Decimal = LottoPrelievo.value
                    StampaTabellaDistinta_Dati_DettagliLotti_Dati(Table, _
                                                                  ObjComponente, _
                                                                  ObjLotto, _
                                                                  TipoDestinazionePrelievo.RigaComponenteDistintaOrdine, _
                                                                  ObjQuantitaLotto)
                Next
            End If

            Dim ListaPrelieviReso As ArrayList
            ' Same grouping as above, but for withdrawals recorded as returns; the destination
            ' type passed on makes the row put the quantity in the return column.
            ListaPrelieviReso = FunzioniControlloQualita.RecuperaPrelievi(DBData, _
                                                                       TipoDestinazionePrelievo.RigaComponenteDistintaOrdineReso, _
                                        ObjComponente.Chiave, _
                                        MagazzinoTransitoProd, 0)
            If ListaPrelieviReso Is Nothing Then Throw New Exception("er_RecuperaPrelievi_" & ObjComponente.Chiave & "_" & TipoDestinazionePrelievo.RigaComponenteDistintaOrdineReso)
            If ListaPrelieviReso.Count > 0 Then
                Dim ObjPrelievo As Prelievo
                Dim ObjLotto As GiacenzaLotto
                Dim LottiPrelievi As New Hashtable

                For Each Prelievo In ListaPrelieviReso
                    ObjPrelievo = DirectCast(Prelievo, Prelievo)
                    ObjLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(DBData, ObjPrelievo.ChiaveLottoPrelievo)
                    If ObjLotto.Chiave <= 0 Then Throw New Exception("er_RecuraGiacenzaLotto")
                    If Not LottiPrelievi.ContainsKey(ObjLotto) Then
                        LottiPrelievi.Add(ObjLotto, ObjPrelievo.Quantita)
                    Else
                        LottiPrelievi(ObjLotto) += ObjPrelievo.Quantita
                    End If
                Next
                For Each LottoPrelievo In LottiPrelievi
                    ObjLotto = DirectCast(LottoPrelievo.key, GiacenzaLotto)
                    If ObjLotto.Chiave <= 0 Then Throw New Exception("er_LottiPrelieviProdEffettivi")
                    Dim ObjQuantitaLotto As Decimal = LottoPrelievo.value
                    StampaTabellaDistinta_Dati_DettagliLotti_Dati(Table, _
                                                                  ObjComponente, _
                                                                  ObjLotto, _
                                                                  TipoDestinazionePrelievo.RigaComponenteDistintaOrdineReso, _
                                                                  ObjQuantitaLotto)
                Next
            End If

        Catch ex As Exception
            ' Any failure is logged and swallowed; rows appended before the failure stay in the
            ' table.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one white row describing a lot and its quantity. The cell spans add up to 14 columns
    ''' (1+5+1+1+1+1+3+1), so the row lines up only with a table built to that width; changing a
    ''' ColumnSpan shifts every later column.
    ''' </summary>
    Private Sub StampaTabellaDistinta_Dati_DettagliLotti_Dati(ByRef Table As Table, _
                                       ByVal ObjComponente As DistintaOrdine, _
                                       ByVal GiacenzaLotto As GiacenzaLotto, _
                                       ByVal TipoDestinazionePrelievo As TipoDestinazionePrelievo, _
                                       ByVal Quantita As Decimal)
        Try
            Dim Row As New TableRow
            Dim Cell As TableCell

            Row.CssClass = "WhiteRow"

            ' An empty leading cell, which leaves the first column blank so the lot text appears
            ' under the component row.
            Cell = New TableCell
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.ColumnSpan = 5
            Cell.Style.Add("padding-left", "10px")
            ' Labels come from the Language dictionary when the key exists, otherwise the key
            ' itself is shown as the label; the same fallback is used for every caption in this
            ' code.
            Cell.Text = If(Language.ContainsKey("lottointerno"), Language("lottointerno"), "lottointerno") & ": " & GiacenzaLotto.LottoInterno
            Cell.Text &= " - " & If(Language.ContainsKey("lottoesterno"), Language("lottoesterno"), "lottoesterno") & ": " & GiacenzaLotto.LottoEsterno
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Center
            ' Repeats the component's unit of measure, since lot quantities are in the same unit.
            Cell.Text = ObjComponente.UnitaMisura
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = ""
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            ' Exactly one of the two quantity cells is filled: return withdrawals go in this
            ' column and normal withdrawals in the next. "N2" formats with the current culture, so
            ' 5 renders as "5.00" or "5,00".
            Cell.Text = If(TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaComponenteDistintaOrdineReso, Quantita.ToString("N2"), "")
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Right
            Cell.Text = If(TipoDestinazionePrelievo = TipoDestinazionePrelievo.RigaComponenteDistintaOrdineReso, "", Quantita.ToString("N2"))
            Row.Cells.Add(Cell)

            ' Trailing blank cells pad the row to the full table width.
            Cell = New TableCell
            Cell.ColumnSpan = 3
            Cell.Text = ""
            Row.Cells.Add(Cell)

            Cell = New TableCell
            Cell.Text = ""
            Row.Cells.Add(Cell)

            Table.Rows.Add(Row)
        Catch ex As Exception
            ' A failure here drops only this row; the caller keeps looping over the remaining
            ' lots.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub


    ''' <summary>
    ''' Escapes the text for use inside a JavaScript string literal, such as the single-quoted
    ''' AjaxExecute arguments. Concatenating with "" turns Nothing into an empty string before
    ''' encoding.
    ''' </summary>
    Private Function CodificaScript(ByVal Testo As String) As String
        Return System.Web.HttpUtility.JavaScriptStringEncode(Testo & "")
    End Function

    ''' <summary>
    ''' Adds one narrow, centred action cell to Row for a component. When the request action is the
    ''' mass-delete mode, the cell may hold a selection checkbox. Otherwise it may hold a button
    ''' that opens a CascadeMenu, whose items depend on edit mode, order state, settings and
    ''' quantities already withdrawn or committed. The cell is added even when it stays empty, so
    ''' the column count of the row does not change.
    ''' </summary>
    Private Sub StampaTabellaDistinta_Dati_CascadeMenu(ByRef DBData As OdbcConnection, ByRef Row As TableRow, ByVal Componente As DistintaOrdine, _
                                                       ByVal ParametriControlloQualita As ParametriControlloQualita, ByVal QuantitaImpegnata As Decimal)
        Try
            Dim Cell As New TableCell
            Cell.HorizontalAlign = HorizontalAlign.Center
            Cell.Width = Unit.Percentage(2)
            ' Set by each branch that adds or expects menu items; only when it is True are the
            ' button and menu attached to the page.
            Dim mostra_pulsante As Boolean = False
            Dim Button As New HtmlInputButton
            ' Button and menu IDs include the component key so each row gets its own menu.
            Button.ID = "ButtonMenu_" & Componente.Chiave
            Button.Attributes.Add("class", "ButtonDownload")
            Dim ToolTip As String = ""
            If Language.ContainsKey("azioni") Then
                ToolTip = Language("azioni")
            Else
                ToolTip = "azioni"
            End If
            Dim CascadeMenu As New ControlliGrafici.CascadeMenu(Login, "Menu_" & Componente.Chiave, Me.ClientID, True, False, ToolTip, 0)
            Dim Url As String = ""
            ' Target container for every AjaxExecute call below, encoded once so it can sit inside
            ' a quoted script argument.
            Dim Contenitore As String = CodificaScript(Request("container2"))

            ' In mass-delete mode the cell holds a checkbox instead of a menu.
            If (Request("azione") & "").Trim = "eliminacomponentidistintamassivo" Then
                If ModalitaScheda = ModalitaScheda.Modifica AndAlso Not Ordine.StatoOrdine = StatoOrdineProduzione.Chiuso Then
                    ' Management must be enabled both as a parameter and as a function.
                    ' Boolean.Parse throws on any value other than True/False, including an empty
                    ' string, which ends in the Catch without adding the cell.
                    Dim GestioneAbilitata As Boolean = ((ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & "")))

                    If GestioneAbilitata Then
                        ' A missing MODALITAELCO key counts as False.
                        If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Not Boolean.Parse(ListaParametri("MODALITAELCO")) Then

                            ' Only open rows with nothing withdrawn and nothing committed can be
                            ' selected, which matches the condition under which the single-row
                            ' delete item is offered in the menu.
                            If Not Componente.SaldaRigaDistinta AndAlso decimal.Parse(Componente.QuantitaPrelevata) = 0 AndAlso decimal.Parse(QuantitaImpegnata) = 0 Then
                                Dim CheckBox As New HtmlInputCheckBox()
                                CheckBox.ID = "Check"
                                ' The Group attribute and the component key attribute are what
                                ' identify a selected row in the page markup.
                                CheckBox.Attributes.Add("Group", "righecomponenti")
                                CheckBox.Attributes.Add("chiavecomponente", Componente.Chiave)
                                Cell.Controls.Add(CheckBox)
                            End If
                        End If
                    End If
                End If
            Else
                ' Same edit conditions as the mass-delete branch; outside them only read-only
                ' views are offered further down.
                If ModalitaScheda = ModalitaScheda.Modifica AndAlso Not Ordine.StatoOrdine = StatoOrdineProduzione.Chiuso Then
                    Dim GestioneAbilitata As Boolean = ((ListaParametri.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaParametri("GESTISCIORDINE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIORDINE") AndAlso Boolean.Parse(ListaFunzioni("GESTISCIORDINE") & "")))
                    If GestioneAbilitata Then
                        If Not ListaParametri.ContainsKey("MODALITAELCO") OrElse Not Boolean.Parse(ListaParametri("MODALITAELCO")) Then
                            ' Set as soon as the editable path is entered, so the button is shown
                            ' here even if no item is added to the menu later.
                            mostra_pulsante = True
                            ' For an open row, withdrawal management depends on two settings: with
                            ' automatic production withdrawals only a read-only view is possible,
                            ' and with traceability on, the quality-control application handles
                            ' withdrawals instead of this application's page.
                            If Not Componente.SaldaRigaDistinta Then
                                If Not ObjLinea.PrelieviAutomaticiProduzione Then
                                    If ParametriControlloQualita.Tracciabilita Then
                                        Url = "app=GestioneControlloQualita"
                                        Url &= "&page=3"
                                        Url &= "&azione=gestioneprelievo"
                                        Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                        Url &= "&chiavedestinazione=" & Componente.Chiave
                                        Url &= "&opzione=chiusuralista"
                                        ' Read-oriented links pass False as the fourth GeneraUrl
                                        ' argument; the modify, delete, settle and reopen links
                                        ' below pass True.
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        ' This URL goes through CodificaScript before being placed
                                        ' inside the single-quoted script argument.
                                        CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    Else
                                        ' Without traceability, withdrawals are handled by page 2
                                        ' of the current application, keyed by component.
                                        Url = "app=" & Request("app")
                                        Url &= "&page=2"
                                        Url &= "&azione=gestioneprelievocomponente"
                                        Url &= "&chiavecomponente=" & Componente.Chiave
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    End If
                                Else
                                    ' With automatic withdrawals and traceability, the withdrawal
                                    ' list opens in read-only mode.
                                    If ParametriControlloQualita.Tracciabilita Then
                                        mostra_pulsante = True
                                        Url = "app=GestioneControlloQualita"
                                        Url &= "&page=3"
                                        Url &= "&azione=gestioneprelievo"
                                        Url &= "&opzione=sololettura"
                                        Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                        Url &= "&chiavedestinazione=" & Componente.Chiave
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    End If
                                End If
                                ' Modify and delete are offered only while nothing has been
                                ' withdrawn or committed for the component; Parse is applied to
                                ' both quantities before comparing with zero.
                                If decimal.Parse(Componente.QuantitaPrelevata) = 0 AndAlso decimal.Parse(QuantitaImpegnata) = 0 Then
                                    Url = "app=" & Request("app")
                                    Url &= "&page=2"
                                    Url &= "&azione=modificacomponentedistintaordine"
                                    Url &= "&chiavecomponente=" & Componente.Chiave
                                    ' Current component values travel in the query string so the
                                    ' edit form can open pre-filled.
                                    Url &= "&componente=" & Componente.CodiceProdotto
                                    Url &= "&coefficiente=" & Componente.Coefficiente
                                    Url &= "&recupero=" & Componente.Recupero
                                    Url &= "&fase=" & Componente.FaseProduzioneAssociata
                                    GeneraUrl(Url, True, True, True, True)
                                    If Language.ContainsKey("modificacomponentedistintaordine") Then
                                        ToolTip = Language("modificacomponentedistintaordine")
                                    Else
                                        ToolTip = "modificacomponentedistintaordine"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonModify", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)

                                    Url = "app=" & Request("app")
                                    Url &= "&page=2"
                                    Url &= "&azione=eliminacomponentedistinta"
                                    Url &= "&chiavecomponente=" & Componente.Chiave
                                    GeneraUrl(Url, True, True, True, True)
                                    If Language.ContainsKey("eliminacomponentedistinta") Then
                                        ToolTip = Language("eliminacomponentedistinta")
                                    Else
                                        ToolTip = "eliminacomponentedistinta"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonDelete", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                End If
                            Else
                                ' A settled row with traceability still offers a read-only view of
                                ' its withdrawals.
                                If ParametriControlloQualita.Tracciabilita Then
                                    Url = "app=GestioneControlloQualita"
                                    Url &= "&page=3"
                                    Url &= "&azione=gestioneprelievo"
                                    Url &= "&opzione=sololettura"
                                    Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                    Url &= "&chiavedestinazione=" & Componente.Chiave
                                    GeneraUrl(Url, True, True, False, True)
                                    If Language.ContainsKey("prelieviperproduzione") Then
                                        ToolTip = Language("prelieviperproduzione")
                                    Else
                                        ToolTip = "prelieviperproduzione"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                End If
                            End If

                            ' Optional lot-change item, shown only when the module is enabled.
                            If ListaModuli.ContainsKey("VISUALIZZASTAMPIPRESSEMESCOLE") AndAlso Boolean.Parse(ListaModuli("VISUALIZZASTAMPIPRESSEMESCOLE")) Then
                                Url = "app=" & Request("app")
                                Url &= "&page=2"
                                Url &= "&azione=gestionecambiolottocomponentihtp"
                                Url &= "&chiavecomponente=" & Componente.Chiave
                                GeneraUrl(Url, True, True, False, True)
                                If Language.ContainsKey("gestionecambiolottocomponentihtp") Then
                                    ToolTip = Language("gestionecambiolottocomponentihtp")
                                Else
                                    ToolTip = "gestionecambiolottocomponentihtp"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonSearchEdit", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            End If

                            ' Settle and reopen exclude each other, and one of the two is always
                            ' added on this path.
                            If Not Componente.SaldaRigaDistinta Then
                                Url = "app=" & Request("app")
                                Url &= "&page=2"
                                Url &= "&azione=saldacomponentedistinta"
                                Url &= "&chiavecomponente=" & Componente.Chiave
                                GeneraUrl(Url, True, True, True, True)
                                If Language.ContainsKey("saldacomponentedistinta") Then
                                    ToolTip = Language("saldacomponentedistinta")
                                Else
                                    ToolTip = "saldacomponentedistinta"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonTick", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            Else
                                Url = "app=" & Request("app")
                                Url &= "&page=2"
                                Url &= "&azione=riapricomponentedistinta"
                                Url &= "&chiavecomponente=" & Componente.Chiave
                                GeneraUrl(Url, True, True, True, True)
                                If Language.ContainsKey("riapricomponentedistinta") Then
                                    ToolTip = Language("riapricomponentedistinta")
                                Else
                                    ToolTip = "riapricomponentedistinta"
                                End If
                                CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonRestore", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                            End If
                        Else
                            ' MODALITAELCO on: only withdrawal items are offered, with no modify,
                            ' delete, settle, reopen or lot-change entries.
                            If Not Componente.SaldaRigaDistinta Then
                                If Not ObjLinea.PrelieviAutomaticiProduzione Then
                                    If ParametriControlloQualita.Tracciabilita Then
                                        Url = "app=GestioneControlloQualita"
                                        Url &= "&page=3"
                                        Url &= "&azione=gestioneprelievo"
                                        Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                        Url &= "&chiavedestinazione=" & Componente.Chiave
                                        Url &= "&opzione=chiusuralista"
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    Else
                                        Url = "app=" & Request("app")
                                        Url &= "&page=2"
                                        Url &= "&azione=gestioneprelievocomponente"
                                        Url &= "&chiavecomponente=" & Componente.Chiave
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    End If
                                Else
                                    ' Unlike the matching branch above, the automatic-withdrawal
                                    ' case here opens the list with chiusuralista rather than
                                    ' sololettura.
                                    If ParametriControlloQualita.Tracciabilita Then
                                        mostra_pulsante = True
                                        Url = "app=GestioneControlloQualita"
                                        Url &= "&page=3"
                                        Url &= "&azione=gestioneprelievo"
                                        Url &= "&opzione=chiusuralista"
                                        Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                        Url &= "&chiavedestinazione=" & Componente.Chiave
                                        GeneraUrl(Url, True, True, False, True)
                                        If Language.ContainsKey("prelieviperproduzione") Then
                                            ToolTip = Language("prelieviperproduzione")
                                        Else
                                            ToolTip = "prelieviperproduzione"
                                        End If
                                        CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                    End If
                                End If
                            Else
                                ' Settled row under MODALITAELCO: a read-only withdrawal view when
                                ' traceability is on.
                                If ParametriControlloQualita.Tracciabilita Then
                                    Url = "app=GestioneControlloQualita"
                                    Url &= "&page=3"
                                    Url &= "&azione=gestioneprelievo"
                                    Url &= "&opzione=sololettura"
                                    Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                                    Url &= "&chiavedestinazione=" & Componente.Chiave
                                    GeneraUrl(Url, True, True, False, True)
                                    If Language.ContainsKey("prelieviperproduzione") Then
                                        ToolTip = Language("prelieviperproduzione")
                                    Else
                                        ToolTip = "prelieviperproduzione"
                                    End If
                                    CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Order not editable (wrong mode or closed): at most a read-only withdrawal
                    ' view, and only with traceability on.
                    If ParametriControlloQualita.Tracciabilita Then
                        mostra_pulsante = True
                        Url = "app=GestioneControlloQualita"
                        Url &= "&page=3"
                        Url &= "&azione=gestioneprelievo"
                        Url &= "&opzione=sololettura"
                        Url &= "&tipodestinazione=" & CInt(TipoDestinazionePrelievo.RigaComponenteDistintaOrdine)
                        Url &= "&chiavedestinazione=" & Componente.Chiave
                        GeneraUrl(Url, True, True, False, True)
                        If Language.ContainsKey("prelieviperproduzione") Then
                            ToolTip = Language("prelieviperproduzione")
                        Else
                            ToolTip = "prelieviperproduzione"
                        End If
                        CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonPackageUp", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    End If
                End If

                ' The drawing item depends on a non-blank document type parameter and at least one
                ' attachment of that type for the product, so this adds a database query per
                ' component row.
                If ListaParametri.ContainsKey("TIPODOCUMENTODISEGNOPRODOTTO") AndAlso (ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO") & "").Trim <> "" Then
                    Dim ListaAllegati As ArrayList = FunzioniProdotti.RecuperaAllegati(DBData, Componente.CodiceProdotto, ListaParametri("TIPODOCUMENTODISEGNOPRODOTTO"), Nothing)
                    If ListaAllegati.Count > 0 Then
                        mostra_pulsante = True
                        Url = "app=" & CodificaScript(Request("app"))
                        Url &= "&page=2"
                        Url &= "&azione=visualizzatavolaprodotto"
                        ' The product code is not placed in the string as plain text. The literal
                        ' is closed and reopened around encodeURIComponent, so the browser
                        ' URL-encodes the code when the item is clicked. For code AB 1 the query
                        ' ends with prodotto=AB%201.
                        Url &= "&prodotto='+ encodeURIComponent('" & Utility.ValidateString(Componente.CodiceProdotto & "", MatchType.DirectString) & "') +'"
                        ' This URL is built without GeneraUrl, unlike the other links in the menu.
                        If Language.ContainsKey("visualtavoloprodotto") Then ToolTip = Language("visualtavoloprodotto") Else ToolTip = "visualtavoloprodotto"
                        CascadeMenu.AddButton("AjaxExecute('" & Url & "','" & Contenitore & "','POST');", "ButtonFilePdf", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                    End If
                End If

                ' Extra-parameters view from another application; it opens in display mode and
                ' receives the component key and its source.
                If ListaModuli.ContainsKey("PARAMETRIAGG") AndAlso Boolean.Parse(ListaModuli("PARAMETRIAGG")) Then
                    mostra_pulsante = True
                    Url = "app=GestioneAnagrafiche"
                    Url &= "&page=28"
                    Url &= "&azione=visualizzaparametriagg"
                    Url &= "&provenienza=GestioneOrdiniProduzioneDistinta"
                    Url &= "&chiavecomponente=" & Componente.Chiave
                    Url &= "&modalitascheda=" & "visualizza"
                    ' All three container names are passed on unchanged so the other application
                    ' can render into the same page regions.
                    Url &= "&container1=" & Request("container1")
                    Url &= "&container2=" & Request("container2")
                    Url &= "&container3=" & Request("container3")
                    If Language.ContainsKey("tabparametriagg") Then ToolTip = Language("tabparametriagg") Else ToolTip = "tabparametriagg"
                    CascadeMenu.AddButton("AjaxExecute('" & CodificaScript(Url) & "','" & Contenitore & "','POST');", "ButtonSearchEdit", ToolTip, ControlliGrafici.CascadeMenu.Direzione.Sinistra)
                End If

                ' A menu with no trigger button is neither linked nor added, so rows without items
                ' show an empty cell. The menu is added to the control itself, not to the cell.
                If mostra_pulsante = True Then
                    CascadeMenu.LinkToControl(Button, ControlliGrafici.CascadeMenu.MouseButtons.LeftButton, ControlliGrafici.CascadeMenu.Direzione.Destra, False)
                    Cell.Controls.Add(Button)
                    Me.Controls.Add(CascadeMenu)
                End If

            End If
            ' The cell is added whether empty, holding a checkbox or holding a button, keeping the
            ' row's column count steady.
            Row.Cells.Add(Cell)
        Catch ex As Exception
            ' Errors are logged with the current user and swallowed; if one occurs before the line
            ' above, the row ends up without this cell.
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region
#End Region


End Class

#Region "Classi"
#End Region
