' Implements invoice-level actions of the sales invoice user control: rebuilding an invoice's
' payment schedules, setting or clearing its sent-to-accounting flag, and building the question,
' info and accounting-transfer windows that drive these actions. The windows post the user's
' choice back through AjaxExecute into the element named by the container2 request value, adding
' confermato=true or false to the URL. GeneraUrl copies the current request state (containers,
' mode, section, search filters, invoice key) into those URLs, so the follow-up request keeps its
' context. Database work uses ODBC connections on Login.DBAziendaString, and each method catches
' its own exceptions and logs them with Utility.LogRecord instead of rethrowing.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports TelnoVan.TelnoVan

Partial Public Class OperazioniFatture
  Inherits System.Web.UI.UserControl

  ''' <summary>
  ''' AllineaScadenze uses this routines object to delete and rebuild schedules, and its
  ''' TipoScadenziario values to select the sales-invoice schedule type.
  ''' </summary>
  Dim FunzioniScadenziari As PWKernel.FunzioniScadenziari

  ''' <summary>
  ''' Builds a one-row, one-cell table holding a right-aligned confirm button for the
  ''' windowgestcommesse window. On any failure it logs the error and returns Nothing, so callers
  ''' must check the result before adding it to a page.
  ''' </summary>
  Private Function GeneraWindowGestisciCommesse_Tabella_Footer(ByRef Url As String) As Table
    Try
      Dim TextBoxNumeroCommessa As TextBox = Nothing

      Dim Tabella As New Table
      Tabella.CssClass = "WhiteTable"

      Dim NewRow As New TableRow

      Dim NewCell As New TableCell
      NewCell.HorizontalAlign = HorizontalAlign.Right

      Dim ButtonConferma As New HtmlInputButton
      ButtonConferma.ID = "ButtonConferma"
      ButtonConferma.Attributes.Add("class", "ButtonBlue")
      ' The click first disables the window's keyboard action and function lists, then posts Url
      ' plus confermato=true to the container2 element. container2 is JavaScript-encoded because
      ' it lands inside a single-quoted script literal, while Url is inserted as given.
      ButtonConferma.Attributes.Add("onclick", "DeActivateActionKeyList('windowgestcommesse');DeActivateFunctionKeyList('windowgestcommesse');" & _
                                                 "AjaxExecute('" & Url & "&confermato=true','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST','windowgestcommesse');")
      ' The caption comes from the Language dictionary, with the key itself as the fallback text.
      ' Most captions below follow the same pattern.
      If Language.ContainsKey("conferma") = True Then
        ButtonConferma.Value = Language("conferma")
      Else
        ButtonConferma.Value = "conferma"
      End If
      NewCell.Controls.Add(ButtonConferma)
      NewRow.Cells.Add(NewCell)

      Tabella.Rows.Add(NewRow)

      Return Tabella
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      Return Nothing
    End Try
  End Function

  ''' <summary>
  ''' Rebuilds the payment schedule of the invoice named by the chiavefattura request value. It
  ''' reads the header, deletes the existing sales-invoice schedules, inserts new ones and resets
  ''' the payment status to NonPagato. It then commits and reopens the invoice card in view mode.
  ''' </summary>
  Private Sub AllineaScadenze()
    ' Connessione serves the header read outside the transaction. Connessione1 owns the
    ' transaction that groups all writes, so they commit or roll back together.
    Dim Connessione As New Odbc.OdbcConnection
    Dim Connessione1 As New Odbc.OdbcConnection
    Dim myTrans As Odbc.OdbcTransaction = Nothing

    Try

      Connessione.ConnectionString = Login.DBAziendaString
      Connessione.Open()

      Connessione1.ConnectionString = Login.DBAziendaString
      Connessione1.Open()

      myTrans = Connessione1.BeginTransaction

      ' A header key of zero or less means the invoice was not found, and throwing here stops
      ' before any write. A non-numeric chiavefattura makes CInt throw, which also ends in the
      ' Catch with a rollback.
      Dim TestataFattura As PWKernel.FunzioniFattureVendita.TestataFatturaVendita = _
                                FunzioniFattureVendita.RecuperaTestataFatturaVendita(Connessione, CInt(Request("chiavefattura")))
      If TestataFattura.Chiave <= 0 Then
        Throw New Exception("er_RecuperaTestataFatturaVendita")
      End If

      ' The old schedules are removed inside the transaction, so a failure in the later insert or
      ' status update rolls the deletion back as well.
      If FunzioniScadenziari.EliminaScadenzeDaChiaveFattura(Connessione1, myTrans, CInt(Request("chiavefattura")), FunzioniScadenziari.TipoScadenziario.FatturaDiVendita) = False Then
        Throw New Exception("er_EliminaScadenzeDaChiaveFattura")
      End If

      ' Receives both connections together with myTrans, so its inserts join the same commit as
      ' the deletion.
      If FunzioniScadenziari.InserisciScadenziario(Connessione, Connessione1, myTrans, CInt(Request("chiavefattura")), FunzioniScadenziari.TipoScadenziario.FatturaDiVendita) = False Then
        Throw New Exception("er_InserisciScadenziario")
      End If

      ' The freshly generated schedules start unpaid, so the header's payment progress is reset to
      ' NonPagato in the same transaction.
      If FunzioniFattureVendita.SettaAvanzamentoPagamentoTestataFatturaVendita(Connessione1, myTrans, CInt(Request("chiavefattura")), PWKernel.FunzioniFattureVendita.StatoPagamentoFattura.NonPagato) = False Then
        Throw New Exception("er_SettaAvanzamentoPagamentoTestataFatturaVendita")
      End If

      ' Clearing myTrans after the commit keeps the Catch from calling Rollback on a committed
      ' transaction if the later mode change or navigation throws.
      myTrans.Commit()
      myTrans = Nothing
      Connessione1.Close()

      Connessione.Close()

      Dim Modalita As RecordLock

      ' Once the data is committed, the invoice is put back into view mode and its card is shown
      ' with no message key.
      FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), Modalita, "visualizza")

      VaiSchedaFattura("")
    Catch ex As Exception
      ' Only writes made through Connessione1 are undone. On failure no navigation happens and the
      ' error is only logged.
      If myTrans IsNot Nothing Then
        myTrans.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
    Finally
      ' Closes whichever connection is still open, which covers failures that occur between Open
      ' and the explicit Close calls.
      If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
      If Connessione1.State <> ConnectionState.Closed Then Connessione1.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Opens a transaction on the company database and commits it. It then sets the invoice named by
  ''' chiavefattura to view mode and returns to its card with no message key.
  ''' </summary>
  Private Sub EmettiScadenze()
    Dim Connessione As New Odbc.OdbcConnection
    Dim myTrans As Odbc.OdbcTransaction = Nothing

    Try

      Connessione.ConnectionString = Login.DBAziendaString
      Connessione.Open()

      myTrans = Connessione.BeginTransaction

      myTrans.Commit()
      myTrans = Nothing

      Connessione.Close()

      Dim Modalita As RecordLock

      FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), Modalita, "visualizza")

      VaiSchedaFattura("")
    Catch ex As Exception
      If myTrans IsNot Nothing Then
        myTrans.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
    End Try
  End Sub

  ''' <summary>
  ''' Follows the same connection and commit sequence as EmettiScadenze. It sets no invoice mode and
  ''' returns to the invoice search with empty arguments.
  ''' </summary>
  Private Sub EmettiScadenzeMultiple()
    Dim Connessione As New Odbc.OdbcConnection
    Dim myTrans As Odbc.OdbcTransaction = Nothing

    Try

      Connessione.ConnectionString = Login.DBAziendaString
      Connessione.Open()

      myTrans = Connessione.BeginTransaction

      myTrans.Commit()
      myTrans = Nothing

      Connessione.Close()

      VaiRicercaFattura("", "")
    Catch ex As Exception
      If myTrans IsNot Nothing Then
        myTrans.Rollback()
      End If
      Utility.LogRecord(ex, Login.Utente)
    Finally
      If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
    End Try
  End Sub

#Region " Routine di generazione della window "

  ''' <summary>
  ''' Appends the current request's state to Url, which is modified in place. UsaTipoRiga adds the
  ''' row type. ChiaveFatturaInTransito adds the customer, causale and currency values.
  ''' ChiaveFattura adds the invoice key, tab, paging, ordering and search filters. Either of the
  ''' last two flags also adds findtiporiga. On an exception the error is logged and Url keeps
  ''' whatever was appended so far.
  ''' </summary>
  Private Sub GeneraUrl(ByRef Url As String, Optional ByVal UsaTipoRiga As Boolean = False, Optional ByVal ChiaveFatturaInTransito As Boolean = False, Optional ByVal ChiaveFattura As Boolean = False)
    Try
      ' These values are URL-encoded on the server. A missing request value yields an empty
      ' parameter, for example &container3= with nothing after it.
      Url = Url & "&container1=" & HttpUtility.UrlEncode(Request.Item("container1"))
      Url = Url & "&container2=" & HttpUtility.UrlEncode(Request.Item("container2"))
      Url = Url & "&container3=" & HttpUtility.UrlEncode(Request.Item("container3"))
      Url = Url & "&containerfooter=" & HttpUtility.UrlEncode(Request.Item("containerfooter"))

      Url = Url & "&modalita=" & HttpUtility.UrlEncode(Request.Item("modalita"))
      Url = Url & "&sezione=" & HttpUtility.UrlEncode(Request.Item("sezione"))
      Url = Url & "&modalitavisualizza=" & HttpUtility.UrlEncode(Request.Item("modalitavisualizza"))

      Url = Url & "&chiaveddt=" & HttpUtility.UrlEncode(Request.Item("chiaveddt"))
      Url = Url & "&provenienza=" & HttpUtility.UrlEncode(Request.Item("provenienza"))
      Url = Url & "&modfatt=" & HttpUtility.UrlEncode(Request.Item("modfatt"))

      ' A blank or missing prefattura is left out entirely rather than sent empty.
      If (Request.Item("prefattura") & "").Trim <> "" Then
        Url = Url & "&prefattura=" & HttpUtility.UrlEncode(Request.Item("prefattura"))
      End If

      If UsaTipoRiga = True Then
        Url = Url & "&tiporiga=" & HttpUtility.UrlEncode(Request.Item("tiporiga"))
      End If
      If ChiaveFattura = True OrElse ChiaveFatturaInTransito = True Then
        ' These segments assume Url ends up inside a single-quoted JavaScript string. The
        ' '+encodeURIComponent('...')+' pattern closes the literal, encodes the value in the
        ' browser at click time and reopens the literal. For example, the value abc becomes
        ' ...&findtiporiga='+encodeURIComponent('abc')+'... in the script.
        Url = Url & "&findtiporiga='+encodeURIComponent('" & Utility.ValidateString(Request.Item("findtiporiga") & "") & "')+'"
      End If

      If ChiaveFatturaInTransito = True Then

        Url = Url & "&cliefatt='+encodeURIComponent('" & Utility.ValidateString(Request.Item("cliefatt") & "") & "')+'"
        Url = Url & "&cliesped='+encodeURIComponent('" & Utility.ValidateString(Request.Item("cliesped") & "") & "')+'"
        Url = Url & "&causale='+encodeURIComponent('" & Utility.ValidateString(Request.Item("causale") & "") & "')+'"

        Url = Url & "&valuta='+encodeURIComponent('" & Utility.ValidateString(Request.Item("valuta") & "") & "')+'"

      End If

      If ChiaveFattura = True Then
        Url = Url & "&chiavefattura=" & HttpUtility.UrlEncode(Request.Item("chiavefattura"))
        Url = Url & "&tab=" & HttpUtility.UrlEncode(Request.Item("tab"))
        Url = Url & "&actualpage=" & HttpUtility.UrlEncode(Request.Item("actualpage"))
        Url = Url & "&totalpage=" & HttpUtility.UrlEncode(Request.Item("totalpage"))
        Url = Url & "&orddettaglio=" & HttpUtility.UrlEncode(Request.Item("orddettaglio"))
        Url = Url & "&ordverso=" & HttpUtility.UrlEncode(Request.Item("ordverso"))
        Url = Url & "&findnumerofattura=" & HttpUtility.UrlEncode(Request.Item("findnumerofattura"))
        Url = Url & "&findcausale=" & HttpUtility.UrlEncode(Request.Item("findcausale"))
        Url = Url & "&findclieint=" & HttpUtility.UrlEncode(Request.Item("findclieint"))
        Url = Url & "&findcliefatt=" & HttpUtility.UrlEncode(Request.Item("findcliefatt"))
        Url = Url & "&findcliesped=" & HttpUtility.UrlEncode(Request.Item("findcliesped"))
        Url = Url & "&finddatacreazioneinizio=" & HttpUtility.UrlEncode(Request.Item("finddatacreazioneinizio"))
        Url = Url & "&finddatacreazionefine=" & HttpUtility.UrlEncode(Request.Item("finddatacreazionefine"))
        Url = Url & "&findinviomail=" & HttpUtility.UrlEncode(Request.Item("findinviomail"))
        Url = Url & "&findstatopagamento=" & HttpUtility.UrlEncode(Request.Item("findstatopagamento"))
        Url = Url & "&findesitopagamento=" & HttpUtility.UrlEncode(Request.Item("findesitopagamento"))
        Url = Url & "&findstatofattele=" & HttpUtility.UrlEncode(Request.Item("findstatofattele"))
        Url = Url & "&findstatocont=" & HttpUtility.UrlEncode(Request.Item("findstatocont"))
        Url = Url & "&cercaschedaproduct='+encodeURIComponent('" & Utility.ValidateString(Request.Item("cercaschedaproduct") & "") & "')+'"
        Url = Url & "&findnumeroddt='+encodeURIComponent('" & Utility.ValidateString(Request.Item("findnumeroddt") & "") & "')+'"
        Url = Url & "&findnumeroordine='+encodeURIComponent('" & Utility.ValidateString(Request.Item("findnumeroordine") & "") & "')+'"
      End If

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Asks FunzioniFattureVendita to release the invoice counter. A False result becomes an
  ''' exception that is only logged, so the caller is not told that it failed.
  ''' </summary>
  Private Sub SbloccaContatoreFattura()
    Try
      If FunzioniFattureVendita.SbloccaContatore(False, "SessionID") = False Then
        Throw New Exception("er_SbloccaContatore")
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Shows a warning that the record is in use by another user. Requests coming from the transit
  ''' area get a full WebWindow whose OK button loads default.aspx at page 2 of the same app. All
  ''' other requests get a simple InfoWindow with a warning icon. The user's description is looked
  ''' up from SessionID only when SessionID is not blank.
  ''' </summary>
  Private Sub GeneraWindowInformazioniRecordLock(ByVal SessionID As String)
    Try
      If (Request.Item("provenienza") & "").Trim <> "" AndAlso (Request.Item("provenienza") & "").Trim = "areatransito" Then

        Dim Window As New WebWindow.WebWindow(Login, "WindowInformazioni", True, Request.Item("container2"))

        Window.Width = 300
        Window.Height = 120
        Window.OnCloseWindow = "DeActivateActionKeyList('WindowInformazioni');DeActivateFunctionKeyList('toolWindowInformazioni');"
        If Language.ContainsKey("attenzione") Then
          Window.Title = Language.Item("attenzione")
        Else
          Window.Title = "attenzione"
        End If

        Dim Table1 As New Table
        Table1.CssClass = "WhiteTable"
        Table1.Width = Unit.Percentage(100)
        Table1.CellPadding = 3
        Table1.CellSpacing = 3

        Dim Row As New TableRow
        Dim Cell As New TableCell
        Cell.HorizontalAlign = HorizontalAlign.Center

        If Language.ContainsKey("elementoinusodautente") Then
          Cell.Text = Language.Item("elementoinusodautente") & " "
        Else
          Cell.Text = "elementoinusodautente" & " "
        End If

        If (SessionID & "").Trim <> "" Then
          Cell.Text = Cell.Text & Utility.RecuperaInformazioniLogin(SessionID).DescrizioneUtente & " "
        End If

        If Language.ContainsKey("permotividisicurezza") Then
          Cell.Text = Cell.Text & Language.Item("permotividisicurezza")
        Else
          Cell.Text = Cell.Text & "permotividisicurezza"
        End If

        Row.Cells.Add(Cell)
        Table1.Rows.Add(Row)

        'Riga vuota
        Row = New TableRow
        Cell = New TableCell
        Cell.Text = "&nbsp;"
        Row.Cells.Add(Cell)
        Table1.Rows.Add(Row)

        Row = New TableRow
        Cell = New TableCell
        Cell.HorizontalAlign = HorizontalAlign.Center

        Dim ButtonOk As New HtmlInputButton
        ButtonOk.Attributes.Add("class", "ButtonGreen")
        ButtonOk.ID = "Button_Ok"
        Dim Condizioni As String = ""

        ' Only app is carried over and page is fixed to 2, so the OK button goes to that page no
        ' matter where the window was opened.
        Condizioni = "app=" & HttpUtility.UrlEncode(Request.Item("app"))

        Condizioni = Condizioni & "&page=2"

        ButtonOk.Attributes.Add("onclick", "DeActivateActionKeyList('WindowInformazioni');DeActivateFunctionKeyList('toolWindowInformazioni');window.location.href = 'default.aspx?" & Condizioni & "'")
        ButtonOk.Value = "ok"
        Cell.Controls.Add(ButtonOk)

        Row.Cells.Add(Cell)
        Table1.Rows.Add(Row)

        Window.Controls.Add(Table1)

        Me.Controls.Add(Window)

      Else

        Dim WebWindow As New WebWindow.InfoWindow(Login, "WindowInformazioni")

        WebWindow.Width = 300
        WebWindow.Height = 120
        If Language.ContainsKey("attenzione") Then
          WebWindow.Title = Language.Item("attenzione")
        Else
          WebWindow.Title = "attenzione"
        End If
        WebWindow.Icon = Global.WebWindow.InfoWindow.IconType.Warning

        If Language.ContainsKey("elementoinusodautente") Then
          ' The message is appended to the window's existing Message in three parts joined by
          ' single spaces: the in-use text, the user description and the security text. A blank
          ' SessionID leaves two spaces in a row.
          WebWindow.Message = WebWindow.Message & Language.Item("elementoinusodautente")
        Else
          WebWindow.Message = WebWindow.Message & "elementoinusodautente"
        End If
        WebWindow.Message = WebWindow.Message & " "

        If SessionID & "" <> "" Then
          WebWindow.Message = WebWindow.Message & Utility.RecuperaInformazioniLogin(SessionID).DescrizioneUtente
        End If
        WebWindow.Message = WebWindow.Message & " "

        If Language.ContainsKey("permotividisicurezza") Then
          WebWindow.Message = WebWindow.Message & Language.Item("permotividisicurezza")
        Else
          WebWindow.Message = WebWindow.Message & "permotividisicurezza"
        End If

        Me.Controls.Add(WebWindow)
      End If
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Builds the yes/no question for setting or clearing the invoice's sent-to-accounting flag. The
  ''' title and question follow the azione value, and any other azione leaves them at the window's
  ''' defaults. Both answers re-post the same azione with all request state from GeneraUrl and
  ''' differ only in confermato.
  ''' </summary>
  Private Sub GeneraWindowSetFattSentContabil()
    Try
      Dim WebWindow As New WebWindow.QuestionWindow(Login, "windowsetfattsentcontabil")

      WebWindow.Width = 300
      WebWindow.Height = 100

      If Request.Item("azione") & "" = "sbloccafattsentcontabil" Then
        If Language.ContainsKey("sbloccafattsentcontabil") = True Then
          WebWindow.Title = Language("sbloccafattsentcontabil")
        Else
          WebWindow.Title = "sbloccafattsentcontabil"
        End If

        If Language.ContainsKey("domandasbloccafattsentcontabil") = True Then
          WebWindow.Message = WebWindow.Message & Language("domandasbloccafattsentcontabil")
        Else
          WebWindow.Message = WebWindow.Message & "domandasbloccafattsentcontabil"
        End If
      ElseIf Request.Item("azione") & "" = "settafattsentcontabil" Then
        If Language.ContainsKey("settafattsentcontabil") = True Then
          WebWindow.Title = Language("settafattsentcontabil")
        Else
          WebWindow.Title = "settafattsentcontabil"
        End If

        If Language.ContainsKey("domandasettafattsentcontabil") = True Then
          WebWindow.Message = WebWindow.Message & Language("domandasettafattsentcontabil")
        Else
          WebWindow.Message = WebWindow.Message & "domandasettafattsentcontabil"
        End If
      End If

      Dim Url As String = "app=" & HttpUtility.UrlEncode(Request.Item("app"))

      Url = Url & "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
      Url = Url & "&azione=" & HttpUtility.UrlEncode(Request.Item("azione"))

      Call GeneraUrl(Url, True, True, True)

      WebWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true" & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
      WebWindow.ActionOnNo = "AjaxExecute('" & Url & "&confermato=false" & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

      Me.Controls.Add(WebWindow)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Applies the answer. Setta starts False, so any azione other than settafattsentcontabil clears
  ''' the flag. Success and failure both reopen the invoice card, passing
  ''' ok_modificafattsentcontabil or er_modificafattsentcontabil as the message key.
  ''' </summary>
  Private Sub SetFattSentContabil()
    Try
      Dim Setta As Boolean = False
      If Request.Item("azione") & "" = "sbloccafattsentcontabil" Then
        Setta = False
      ElseIf Request.Item("azione") & "" = "settafattsentcontabil" Then
        Setta = True
      End If

      If FunzioniFattureVendita.SettaFlagSentContabilita(Request.Item("chiavefattura"), Setta) = False Then
        ' The exception text carries the invoice key, so the log entry shows which invoice failed.
        Throw New Exception("er_SettaFlagSentContabilita_" & Request.Item("chiavefattura"))
      End If

      VaiSchedaFattura("ok_modificafattsentcontabil")

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
      VaiSchedaFattura("er_modificafattsentcontabil")
    End Try
  End Sub

  ''' <summary>
  ''' Asks for confirmation before transferring to accounting. listachiavifatt is copied into the
  ''' answer URL, so the confirmed request still carries the selected invoice keys.
  ''' </summary>
  Private Sub GeneraWindowTransferToContabilita()
    Try
      Dim WebWindow As New WebWindow.QuestionWindow(Login, "windowtransfertocontabilita")

      WebWindow.Width = 300
      WebWindow.Height = 100

      If Language.ContainsKey("transfertocontabilita") = True Then
        WebWindow.Title = Language("transfertocontabilita")
      Else
        WebWindow.Title = "transfertocontabilita"
      End If

      If Language.ContainsKey("domandatransfertocontabilita") = True Then
        WebWindow.Message = WebWindow.Message & Language("domandatransfertocontabilita")
      Else
        WebWindow.Message = WebWindow.Message & "domandatransfertocontabilita"
      End If

      Dim Url As String = "app=" & HttpUtility.UrlEncode(Request.Item("app"))

      Url = Url & "&page=" & HttpUtility.UrlEncode(Request.Item("page"))
      Url = Url & "&azione=" & HttpUtility.UrlEncode(Request.Item("azione"))
      Url = Url & "&listachiavifatt=" & HttpUtility.UrlEncode(Request.Item("listachiavifatt"))

      Call GeneraUrl(Url, True, True, True)

      WebWindow.ActionOnYes = "AjaxExecute('" & Url & "&confermato=true" & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
      WebWindow.ActionOnNo = "AjaxExecute('" & Url & "&confermato=false" & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

      Me.Controls.Add(WebWindow)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  ''' <summary>
  ''' Builds a 400x250 accounting-file window whose contents come from
  ''' GeneraWindowTransferToContabilitaDaA_Tabella. It then adds keyboard managers bound to the same
  ''' list ids that OnCloseWindow deactivates.
  ''' </summary>
  Private Sub GeneraWindowTransferToContabilitaDaA()
    Try
      Dim Window As New WebWindow.WebWindow(Login, "windowtransfertocontabilitadaa",
                                            True, Request.Item("container2"))

      If Language.ContainsKey("filecontabilita") Then
        Window.Title = Language.Item("filecontabilita")
      Else
        Window.Title = "filecontabilita"
      End If
      Window.Width = 400
      Window.Height = 250

      GeneraWindowTransferToContabilitaDaA_Tabella(Window)

      Window.OnCloseWindow = "DeActivateActionKeyList('windowtransfertocontabilitadaa');DeActivateFunctionKeyList('toolwindowtransfertocontabilitadaa');"

      Me.Controls.Add(Window)

      ' No button list is supplied. Casting Nothing to the specific list type is what picks the
      ' action-key or function-key KeyboardManager constructor overload.
      Dim KeyboardListAction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListAction), "windowtransfertocontabilitadaa")

      Me.Controls.Add(KeyboardListAction)

      Dim KeyboardListFunction As New ControlliGrafici.KeyboardManager(Login, CType(Nothing, ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction), "toolwindowtransfertocontabilitadaa")

      Me.Controls.Add(KeyboardListFunction)

      Dim DivContainer4 As New HtmlGenericControl("DIV")
      DivContainer4.ID = "Container4"
      Me.Controls.Add(DivContainer4)

      Dim DivContainer5 As New HtmlGenericControl("DIV")
      DivContainer5.ID = "Container5"
      Me.Controls.Add(DivContainer5)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

#End Region

End Class
