' Builds the action cell of a production-specification row. When the sheet is in edit mode,
' neither the order nor the phase is deleted, and the function list enables GESTISCISPECIFICHE,
' the cell gets a button that opens a cascade menu with modify and delete entries. Each entry
' sends an AJAX POST with the specification key and the current contents of the hidden open-phases
' and open-specs fields. Errors are logged instead of raised.
Imports TelnoVan.TelnoVan
Imports PWKernel.FunzioniOrdiniProduzione
Imports TelnoVan.Extensions

Imports ControlliGrafici
Imports System.Web.UI
Imports PWReport
Imports SC = System.Web.UI.ScriptManager

Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

    Public Sub New()
    End Sub

#Region "Tabella Specifica Produzione"

    ''' <summary>
    ''' Appends one cell to Row. The cell is empty unless all the edit conditions hold and the
    ''' GESTISCISPECIFICHE flag is true.
    ''' </summary>
    Private Sub StampaTabella_Specifiche_Dati_CascadeMenu(ByRef Row As System.Web.UI.WebControls.TableRow, ByRef DBData As System.Data.Odbc.OdbcConnection, ByVal ObjFase As FasediProduzione,
                                                    ByVal ObjSpecifica As SpecificaProduzione)

        Try
            Dim Cella As New System.Web.UI.WebControls.TableCell
            Cella.CssClass = "CellaBordataInferiore"
            Cella.Width = System.Web.UI.WebControls.Unit.Percentage(2)
            Cella.HorizontalAlign = System.Web.UI.WebControls.HorizontalAlign.Center
            Dim Button As System.Web.UI.HtmlControls.HtmlInputButton = Nothing
            Dim CMenu As CascadeMenu = Nothing
            Dim StringaNome As String = ""
            Dim Url As String = ""
            Dim NomeComando As String = ""
            If ModalitaScheda = ModalitaScheda.Modifica AndAlso Ordine.StatoOrdine <> StatoOrdineProduzione.Eliminato AndAlso
                ObjFase.StatoFase <> StatoOrdineProduzione.Eliminato Then

                ' The blank check skips parsing for empty values. Boolean.Parse throws on any
                ' other text that is not True or False, and the catch then logs the error, so Row
                ' gets no cell.
                If ListaFunzioni.ContainsKey("GESTISCISPECIFICHE") AndAlso (ListaFunzioni("GESTISCISPECIFICHE") & "").Trim <> "" AndAlso
                    Boolean.Parse(ListaFunzioni("GESTISCISPECIFICHE")) Then
                    Button = New System.Web.UI.HtmlControls.HtmlInputButton
                    Button.Attributes.Add("class", "ButtonDownload")
                    ' The specification key makes each row's button and menu ID unique within the
                    ' control.
                    Button.ID = "ButtonMenu_S_" & ObjSpecifica.Chiave
                    Cella.Controls.Add(Button)

                    ' If no translation exists, the raw key is used as the menu caption.
                    If Language.ContainsKey("azione") Then
                        NomeComando = Language("azione")
                    Else
                        NomeComando = "azione"
                    End If
                    CMenu = New CascadeMenu(Login, "Menu_S_" & ObjSpecifica.Chiave, Me.ClientID, True, False, NomeComando, 0)

                    Url = "app=" & Uri.EscapeDataString(Request("app") & "")
                    Url &= "&page=2"
                    Url &= "&azione=modificaspecifica"
                    Url &= "&chiavefase=" & ObjSpecifica.ChiaveFase
                    Url &= "&chiavespecifica=" & ObjSpecifica.Chiave
                    Url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                    Url &= "&specopen='+encodeURIComponent($('" & Me.ClientID & "_HiddenSpecOpen').value)+'"

                    GeneraUrl(Url, True, True, True, False)
                    ' Only container2 is escaped, because the quotes inside Url are meant to break
                    ' out of the string.
                    CMenu.AddButton("AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonModify",
                                    Language.Translate("modificaspecifica", ""), CascadeMenu.Direzione.Destra)

                    ' The delete request carries only the specification key, with no phase key.
                    Url = "app=" & Uri.EscapeDataString(Request("app") & "")
                    Url &= "&page=2"
                    Url &= "&azione=eliminaspecifica"
                    Url &= "&chiavespecifica=" & ObjSpecifica.Chiave
                    Url &= "&fasiaperte='+ encodeURIComponent($('" & Me.ClientID & "_HiddenFasiAperte').value)+'"
                    Url &= "&specopen='+encodeURIComponent($('" & Me.ClientID & "_HiddenSpecOpen').value)+'"
                    GeneraUrl(Url, True, True, True, False)
                    CMenu.AddButton("AjaxExecute('" & Url & "','" & System.Web.HttpUtility.JavaScriptStringEncode(Request("container2")) & "','POST');", "ButtonDelete",
                                    Language.Translate("eliminaspecifica", ""), CascadeMenu.Direzione.Destra)

                    ' A left click on the button opens the menu toward the left.
                    CMenu.LinkToControl(Button, CascadeMenu.MouseButtons.LeftButton, CascadeMenu.Direzione.Sinistra, False)

                    ' The menu is added to the user control, not to the cell.
                    Me.Controls.Add(CMenu)
                    Cella.Controls.Add(Button)

                End If
            End If


            ' The cell is added even when it has no button, so every row keeps the same column
            ' count.
            Row.Cells.Add(Cella)

        Catch ex As Exception
            Utility.LogRecord(ex, Me.Login.Utente)
        End Try

    End Sub

#End Region

End Class
