' Implements a user control's actions for creating and deleting labels, and for the window that
' creates labels for a document row. Each action ends by adding controls or a SCRIPT element to
' the control tree, and that output drives the next client request through AjaxExecute.
' InserisciEtichetta reads its inputs from the request, opens an ODBC connection and inserts the
' requested number of labels inside one transaction. Deletion takes two requests:
' GeneraWindowEliminaEtichetta builds a Yes/No popup whose Yes action posts the same parameters
' with confermato=true, and EliminaEtichetta performs the delete. GeneraUrl copies the container,
' paging and search parameters into every generated URL, so the list keeps its state between
' requests.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ControlliWeb
Imports System.Drawing
Imports System.Web
Imports Siberix.ReportWriter
Imports System.Data.Odbc
Imports TelnoVan
Imports System.Globalization
Imports OnBarcode.Barcode

Partial Public Class OperazioniEtichette
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"


    'dichiarazione separatore numerico

#End Region

#Region "Generatore"
    Private Sub InserisciEtichetta()

        Dim Connessione As New OdbcConnection
        ' Stays Nothing until BeginTransaction succeeds, so the catch block rolls back only a
        ' transaction that was actually opened.
        Dim Transazione As OdbcTransaction = Nothing

        Try
            'apro la connessione al db
            Connessione.ConnectionString = Login.DBAziendaString
            ' Every lookup below, and the inserts, share this one connection.
            Connessione.Open()

            'carico informazioni sulla tipologia di etichetta da generare
            Dim TipologiaEtichetta As PWKernel.FunzioniEtichette.TipoEtichetta = CType(Integer.Parse(If(Request.Item("tipoetichetta"), "").Trim), PWKernel.FunzioniEtichette.TipoEtichetta)
            'recupero anagrafica etichetta
            Dim AnagraficaEtichetta As PWKernel.FunzioniEtichette.AnagraficaEtichetta = FunzioniEtichette.RecuperaAnagraficaEtichetta(Connessione, Integer.Parse(If(Request.Item("tipoetichetta"), "").Trim))

            ' An empty registry code means the label type was not found. A missing or non-numeric
            ' tipoetichetta already fails earlier, in Integer.Parse, with a FormatException that
            ' the same catch block handles.
            If If(CStr(AnagraficaEtichetta.Codice), "").Trim = "" Then
                Throw New Exception("er_RecuperaAnagraficaEtichetta")
            End If

            'carico le informazioni del prodotto
            Dim Prodotto As New PWKernel.FunzioniProdotti.Prodotto
            ' These defaults apply when the label type needs no product: no lot, quantity 0, and
            ' exactly one label.
            Dim LottoInterno As Integer = 0
            Dim QtaPezziPerEti As Decimal = 0
            Dim NumEtichette As Integer = 1
            Dim Intestatario As String = ""
            Dim Periodo As String = ""

            ' Inside this block the product is optional. If no prodotto parameter is sent,
            ' Prodotto keeps its empty fields, and the insert below receives "" through the If(…,
            ' "") guards.
            If AnagraficaEtichetta.NecessitaProdotto Then

                If If(Request.Item("prodotto"), "").Trim <> "" Then
                    Prodotto = FunzioniProdotti.PrelevaProdotto(Request.Item("prodotto"), False, False)
                    If If(Prodotto.Codice, "").Trim = "" Then
                        Throw New Exception("er_PrelevaProdotto")
                    End If
                End If

                'se è stato indicato un lotto allora lo recupero
                If Request.Item("chiavelotto") <> "" AndAlso Integer.Parse(Request.Item("chiavelotto")) > 0 Then

                    ' The lot parameter is the key of a stock record. The label stores that
                    ' record's lot header key (ChiaveTestataLotto), not the key passed in the
                    ' request.
                    Dim Giacenza As PWKernel.FunzioniControlloQualita.GiacenzaLotto = FunzioniControlloQualita.RecuperaGiacenzaLotto(Connessione, CInt(Request.Item("chiavelotto")))

                    ' A missing parameter compares equal to "" in VB, so the check above skips the
                    ' lot lookup. A non-positive key also skips it, and a lookup that returns no
                    ' record is an error.
                    If Giacenza.Chiave <= 0 Then
                        Throw New Exception("er_RecuperaGiacenzaLotto")
                    End If

                    LottoInterno = Giacenza.ChiaveTestataLotto
                End If

                If If(Request.Item("numpezzi"), "").Trim <> "" Then
                    ' The comma is replaced with a dot before parsing with FormatoDecimali, so
                    ' "2,5" and "2.5" both become the text "2.5". The Double result is then
                    ' widened to Decimal.
                    QtaPezziPerEti = Double.Parse(Request.Item("numpezzi").Replace(",", "."), FormatoDecimali)
                End If

                If If(Request.Item("numeroetichette"), "").Trim <> "" Then
                    ' A non-numeric value throws here, before any transaction exists, so nothing
                    ' is written.
                    NumEtichette = Integer.Parse(Request.Item("numeroetichette"))
                End If

            End If

            ' These two values are read whether or not the label type needs a product. A missing
            ' parameter becomes "".
            Intestatario = If(Request.Item("intestatario"), "")
            Periodo = If(Request.Item("periodo"), "")

            'apro la transazione
            Transazione = Connessione.BeginTransaction

            'inserisco l'etichetta
            For q = 1 To NumEtichette
                ' A return value of zero or less counts as failure. Example: numeroetichette=3 and
                ' the second insert fails, so the exception rolls back the first insert too, and
                ' no labels are kept.
                If FunzioniEtichette.InserisciEtichetta(Connessione, Transazione, _
                                                        TipologiaEtichetta, If(Prodotto.Codice, ""), LottoInterno, If(Prodotto.UnitaMisura, ""), QtaPezziPerEti, _
                                                        PWKernel.FunzioniEtichette.TipoRiferimento.Nessuno, 0, 0, Intestatario, Periodo, "") <= 0 Then
                    Throw New Exception("er_InserisciEtichetta")
                End If
            Next

            'committo la transazione
            Transazione.Commit()

            'chiudo la connessione al db
            Connessione.Close()

            ' This only queues a client script that reloads the list, so it runs after the
            ' connection is closed.
            VaiElencoEtichette()

        Catch ex As Exception
            'genero il popup con il messaggio di errore
            GeneraWindowNuovaEtichetta()
            ' The same generic message is shown whatever the actual exception was. The detail only
            ' reaches the log.
            GeneraWindowInformazioni("er_InserisciEtichetta")

            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)

            'rollback della transazione
            If Transazione IsNot Nothing Then
                Transazione.Rollback()
            End If
        Finally
            'chiudo la connessione al db
            If Connessione.State <> ConnectionState.Closed Then Connessione.Close()
        End Try

    End Sub

#End Region

#Region "Eliminazione"

    ''' <summary>
    ''' Builds the confirmation popup. Nothing is deleted here; the Yes button repeats the request
    ''' with confermato=true added.
    ''' </summary>
    Private Sub GeneraWindowEliminaEtichetta()

        Try

            Dim PopUp As New WebWindow.QuestionWindow(Login, "windoweliminaetichetta")
            PopUp.Width = 300
            PopUp.Height = 100

            If Language.ContainsKey("eliminaetichetta") Then
                PopUp.Title = Language("eliminaetichetta")
            Else
                PopUp.Title = "eliminaetichetta"
            End If

            If Language.ContainsKey("domandaeliminaetichetta") Then
                ' Text is appended to the existing message instead of replacing it. The localized
                ' text is used when available, otherwise the raw key.
                PopUp.Message &= Language("domandaeliminaetichetta")
            Else
                PopUp.Message &= "domandaeliminaetichetta"
            End If

            Dim Url As String
            Url = "app=" & Request.Item("app")
            Url &= "&page=" & Request.Item("page")
            Url &= "&azione=" & Request.Item("azione")
            Url &= "&chiave=" & Request.Item("chiave")
            ' The True flags add the containers, paging and search filters, so the list state
            ' survives the confirmation round trip.
            GeneraUrl(Url, True, True, True, False)
            ' JavaScriptStringEncode escapes quotes in the URL and container id so they can sit
            ' inside single-quoted JavaScript literals. The result of the delete is loaded into
            ' container2.
            PopUp.ActionOnYes = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url & "&confermato=true") & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"
            Me.Controls.Add(PopUp)

        Catch ex As Exception
            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub


    ''' <summary>
    ''' Both outcomes reload the list. On failure, the error popup is added first and the list
    ''' reload follows.
    ''' </summary>
    Private Sub EliminaEtichetta()

        Try
            'elimino l'etichetta
            If FunzioniEtichette.EliminaEtichetta(CInt(Request.Item("chiave"))) = False Then
                Throw New Exception("er_EliminaEtichetta")
            End If

            'torno all'elenco delle etichette
            VaiElencoEtichette()

        Catch ex As Exception
            'genero il popup con il messaggio di errore e ricarico l'elenco
            GeneraWindowInformazioni("er_EliminaEtichetta")
            VaiElencoEtichette()

            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Informazioni"

    ''' <summary>
    ''' Picks the icon and title from a marker in the message key. Plain information is shown only
    ''' when the MESSAGGIOCONFERMA function is enabled, while warnings and errors are always shown.
    ''' </summary>
    Private Sub GeneraWindowInformazioni(ByVal Informazioni As String)

        Try

            Dim Tipo As String = "informazioni"

            ' The marker can appear anywhere in the text, and "at_" is checked before "er_".
            ' Example: "er_EliminaEtichetta" contains no "at_" but does contain "er_", so it
            ' becomes an error.
            If If(Informazioni, "").ToString.IndexOf("at_") <> -1 Then
                Tipo = "attenzione"
            ElseIf If(Informazioni, "").ToString.IndexOf("er_") <> -1 Then
                Tipo = "errore"
            End If

            'se sono abilitati i messaggi di conferma allora genero tutti i cartigli, altrimenti solo quelli che vengono da errore
            Dim GeneraPopUp As Boolean = False

            If Tipo = "informazioni" Then
                If ListaFunzioni.ContainsKey("MESSAGGIOCONFERMA") Then
                    ' Boolean.Parse throws on a value other than true/false. The catch block then
                    ' logs it and no popup is produced.
                    If Boolean.Parse(ListaFunzioni.Item("MESSAGGIOCONFERMA")) Then GeneraPopUp = True
                End If
            Else
                GeneraPopUp = True
            End If

            If GeneraPopUp Then
                Dim PopUp As New WebWindow.InfoWindow(Login, "WindowInformazioni")
                PopUp.Width = 300
                PopUp.Height = 100

                If Tipo = "informazioni" Then
                    PopUp.Icon = WebWindow.InfoWindow.IconType.Information
                    If Language.ContainsKey("informazioni") Then
                        PopUp.Title = Language("informazioni")
                    Else
                        PopUp.Title = "informazioni"
                    End If
                ElseIf Tipo = "attenzione" Then
                    PopUp.Icon = WebWindow.InfoWindow.IconType.Attention
                    If Language.ContainsKey("attenzione") Then
                        PopUp.Title = Language("attenzione")
                    Else
                        PopUp.Title = "attenzione"
                    End If
                ElseIf Tipo = "errore" Then
                    PopUp.Icon = WebWindow.InfoWindow.IconType.[Error]
                    If Language.ContainsKey("errore") Then
                        PopUp.Title = Language("errore")
                    Else
                        PopUp.Title = "errore"
                    End If
                End If

                ' If the key has no translation, the key itself is shown as the message.
                If Language.ContainsKey(If(Informazioni, "")) Then
                    PopUp.Message &= Language(If(Informazioni, ""))
                Else
                    PopUp.Message &= Informazioni
                End If

                Me.Controls.Add(PopUp)
            End If

        Catch ex As Exception
            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Elenco etichette"

    ''' <summary>
    ''' Emits a SCRIPT element that asks the client to load list page 1 into container1. It writes
    ''' nothing to the database, so callers can use it on both success and failure paths.
    ''' </summary>
    Private Sub VaiElencoEtichette()

        Try

            'carico l'elenco delle etichette
            Dim Script As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & Request.Item("app")
            ' The page number is fixed at 1, while the actual list page the user was on travels in
            ' actualpage, which GeneraUrl adds.
            Url &= "&page=" & "1" 'pagina dell'elenco delle etichette
            GeneraUrl(Url, True, True, True, False)
            ' The configuration search filters are not carried over, because the last flag is
            ' False.
            Script.InnerHtml = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1")) & "','POST');"
            Me.Controls.Add(Script)

        Catch ex As Exception
            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Funzioni Elenco"

    ''' <summary>
    ''' Appends parameter groups to the caller's string through ByRef. If an exception occurs
    ''' partway, the groups already appended stay in Url, and the caller goes on with that partial
    ''' string after the error is logged.
    ''' </summary>
    Private Sub GeneraUrl(ByRef Url As String, ByVal Container As Boolean, ByVal Paginazione As Boolean, ByVal Ricerca As Boolean, ByVal RicercaConfig As Boolean)

        Try

            'container
            If Container Then
                ' Each value is URL-encoded. A missing request value still adds the parameter
                ' name, with an empty value.
                Url &= "&container1=" & HttpUtility.UrlEncode(Request.Item("container1"))
                Url &= "&container2=" & HttpUtility.UrlEncode(Request.Item("container2"))
                Url &= "&container3=" & HttpUtility.UrlEncode(Request.Item("container3"))
            End If

            'paginazione
            If Paginazione Then
                ' Paging and sort order are passed back unchanged, so a reloaded list opens where
                ' the user left it.
                Url &= "&actualpage=" & HttpUtility.UrlEncode(Request.Item("actualpage"))
                Url &= "&totalpage=" & HttpUtility.UrlEncode(Request.Item("totalpage"))
                Url &= "&orddettaglio=" & HttpUtility.UrlEncode(Request.Item("orddettaglio"))
                Url &= "&ordverso=" & HttpUtility.UrlEncode(Request.Item("ordverso"))
            End If

            'ricerca
            If Ricerca Then
                ' nonricaricapagina is forwarded here and is also checked by
                ' GeneraWindowEtichettePerRigaDocumento to decide whether closing the window
                ' reloads the whole page.
                Url &= "&nonricaricapagina=" & HttpUtility.UrlEncode(Request.Item("nonricaricapagina"))
                Url &= "&findprodotto=" & HttpUtility.UrlEncode(Request.Item("findprodotto"))
                Url &= "&cercalotto=" & HttpUtility.UrlEncode(Request.Item("cercalotto"))
                Url &= "&cercaddt=" & HttpUtility.UrlEncode(Request.Item("cercaddt"))
                Url &= "&cercaordineprod=" & HttpUtility.UrlEncode(Request.Item("cercaordineprod"))
            End If

            'ricerca configurazione
            If RicercaConfig Then
                ' These filters are added only when RicercaConfig is True. Every caller in this
                ' class passes False.
                Url &= "&cercastato=" & HttpUtility.UrlEncode(Request.Item("cercastato"))
                Url &= "&cercatipo=" & HttpUtility.UrlEncode(Request.Item("cercatipo"))
                Url &= "&cercacausale=" & HttpUtility.UrlEncode(Request.Item("cercacausale"))
                Url &= "&cercanazione=" & HttpUtility.UrlEncode(Request.Item("cercanazione"))
                Url &= "&cercaelemento=" & HttpUtility.UrlEncode(Request.Item("cercaelemento"))
                Url &= "&cercaprodotto=" & HttpUtility.UrlEncode(Request.Item("cercaprodotto"))
                Url &= "&cercacopie=" & HttpUtility.UrlEncode(Request.Item("cercacopie"))
                Url &= "&cercasovrascrivi=" & HttpUtility.UrlEncode(Request.Item("cercasovrascrivi"))
                Url &= "&cercastampante=" & HttpUtility.UrlEncode(Request.Item("cercastampante"))
            End If

        Catch ex As Exception
            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

#Region "Etichette per riga documento"

    ''' <summary>
    ''' Builds the 900×500 window for creating labels for a document row. It fills the toolbar and
    ''' table through the two helper methods, and defines what happens when the window is closed.
    ''' </summary>
    Private Sub GeneraWindowEtichettePerRigaDocumento()

        Try
            Dim Window As New WebWindow.WebWindow(Login, "windownuovaetichettaperrigadocumento", True, Request.Item("container2"))

            'titolo
            If Language.ContainsKey("nuovaetichetta") Then
                Window.Title = Language("nuovaetichetta")
            Else
                Window.Title = "nuovaetichetta"
            End If

            'impostazioni pop-up
            Window.Width = 900
            ' The toolbar and table helpers are called after the size is set and before the close
            ' action is defined. GeneraPopup is passed to the table helper and tested afterwards.
            Window.Height = 500

            'dichiarazione variabile 'generapopup'
            Dim GeneraPopup As Boolean = True

            'creo i bottoni della barra degli strumenti del pop-up
            GeneraWindowEtichettePerRigaDocumento_ToolBar(Window)

            'recupero le informazioni sulla tipologia di etichetta e le rendo disponibili al crud di inserimento
            GeneraWindowEtichettePerRigaDocumento_Tabella(Window, GeneraPopup)

            If GeneraPopup = False Then GeneraPopup = True

            If GeneraPopup Then

                'al click su 'chiudi' cancello tutte le ultime etichette salvate in ordine di tempo
                Dim Url As String = "app=" & Request.Item("app")
                Url &= "&page=" & Request.Item("page")
                Url &= "&azione=eliminasospesi"
                GeneraUrl_EtichettePerRigaDocumento(Url, False, True)
                ' The trailing semicolon in this script lets the navigation script be appended
                ' directly after it.
                Dim ExecuteSospesi As String = "AjaxExecute('" & HttpUtility.JavaScriptStringEncode(Url) & "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container2")) & "','POST');"

                'torno indietro all'elenco delle etichette della riga documento selezionata all'inizio
                'creo il link di ritorno
                Url = ""

                ' When nonricaricapagina is "true", Url stays empty. Closing then only runs the
                ' cleanup call and stays on the current page.
                If If(Request.Item("nonricaricapagina"), "").Trim <> "true" Then

                    ' The request value is matched against the TipoRiferimento members. Each
                    ' member leads to a fixed app and page on its own document screen, and a value
                    ' that matches none leaves Url empty.
                    Select Case Request.Item("tiporigariferimento")

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTAcquisto
                            Url = "app=" & "GestioneDDTFornitore"
                            Url &= "&page=" & "6"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            ' The full page navigation is escaped for a single-quoted JavaScript
                            ' literal, like the AJAX call.
                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaPreventivoCliente
                            Url = "app=" & "GestioneAllestimentiVendita"
                            Url &= "&page=" & "3"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaDDTVendita
                            Url = "app=" & "GestioneDDTVendita"
                            Url &= "&page=" & "6"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaPackingList
                            Url = "app=" & "GestionePackingList"
                            Url &= "&page=" & "2"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaFatturaVendita
                            Url = "app=" & "GestioneFattureVendita"
                            Url &= "&page=" & "6"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaOrdineProduzione
                            Url = "app=" & "GestioneOrdiniProduzione"
                            Url &= "&page=" & "6"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                        Case PWKernel.FunzioniEtichette.TipoRiferimento.RigaOrdineVendita
                            Url = "app=" & "GestioneMagazzino"
                            Url &= "&page=" & "5"
                            GeneraUrl_EtichettePerRigaDocumento(Url, False, True)

                            Url = "window.location.href='" & HttpUtility.JavaScriptStringEncode("default.aspx?" & Url) & "'"

                    End Select

                End If

                ' On close, the cleanup request runs first, then the navigation back to the
                ' document row's screen, if one was chosen.
                Window.OnCloseWindow = ExecuteSospesi & Url

            Else
                Window.Chiudibile = False
            End If

            Me.Controls.Add(Window)

            'aggiungo l'oggetto per la gestione della tastiera nella tabella principale
            Dim KeyboardConfg As New ControlliGrafici.KeyboardManager.KeyboardButtonsListAction
            ' Pressing Enter inside the window triggers the confirm button, found by the control's
            ' client id plus "_ButtonConferma".
            KeyboardConfg.EnterKey = Me.ClientID & "_ButtonConferma"
            Dim KeyboardTabella As New ControlliGrafici.KeyboardManager(Login, KeyboardConfg, "windownuovaetichettaperrigadocumento")
            Me.Controls.Add(KeyboardTabella)

            'aggiungo l'oggetto per la gestione della tastiera nella toolbar
            Dim KeyboardToolbar As New ControlliGrafici.KeyboardManager(Login, New ControlliGrafici.KeyboardManager.KeyboardButtonsListFunction, "toolwindownuovaetichettaperrigadocumento")
            ' A second keyboard manager handles the toolbar, identified by the "tool" prefix on
            ' the window id.
            Me.Controls.Add(KeyboardToolbar)

            ' Empty containers with ids Container4 and Container5 are added after the window, and
            ' their content is not set here.
            Dim DivContainer4 As New HtmlGenericControl("DIV")
            DivContainer4.ID = "Container4"
            Me.Controls.Add(DivContainer4)

            ' The variable is reused for the second div. Each Add keeps its own instance in the
            ' control tree.
            DivContainer4 = New HtmlGenericControl("DIV")
            DivContainer4.ID = "Container5"
            Me.Controls.Add(DivContainer4)

        Catch ex As Exception
            'loggo l'errore
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

#End Region

End Class
