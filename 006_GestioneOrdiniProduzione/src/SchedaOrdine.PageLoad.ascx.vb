' Code-behind for a user control that shows one production order and answers each request by
' building only the part of the page named by the "azione" parameter. The first request carries no
' action, so it gets three empty DIVs and a script that calls the control back by AJAX with a load
' or edit action. Every request first runs InizializzaValori, which fills the order, its
' production line, the helper objects and the numeric and job settings that the rendering methods
' share. StampaTabella then opens one ODBC connection and passes it to each part of the card, and
' it closes the connection whatever happens.
Option Strict Off
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic
Partial Public Class SchedaOrdine
    Inherits System.Web.UI.UserControl

#Region "Dichiarazioni"


    ''' <summary>
    ''' Each of these helpers is built with the session login in InizializzaValori on every request,
    ''' so it is Nothing until that method has run.
    ''' </summary>
    Private FunzioniProdotti As PWKernel.FunzioniProdotti
    Private FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
    Private FunzioniDocumentale As PWKernel.FunzioniDocumentale
    Private FunzioniStampe As PWKernel.FunzioniStampe
    Private FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
    Private FunzioniMagazzino As PWKernel.FunzioniMagazzino

    ''' <summary>
    ''' The production line of the current order, loaded from Ordine.LineaProduzione;
    ''' InizializzaValori throws if its code comes back blank.
    ''' </summary>
    Dim ObjLinea As PWKernel.FunzioniAnagrafiche.LineaProduzione
    Private FunzioniElementi As PWKernel.FunzioniElementi

    ''' <summary>
    ''' User modules of the "GestioneEtichette" application, kept apart from ListaModuli, which
    ''' holds the modules of the current app.
    ''' </summary>
    Private ListaModuliEtich As Dictionary(Of String, String)


    'parte commessa
    Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb

#End Region

#Region "Page Load"

    ''' <summary>
    ''' A fixed ID keeps the ClientID prefix the same on every request, so the container IDs built
    ''' in GeneraContainer match the DIVs that later AJAX calls target.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        Me.ID = "SchedaOrdine"
    End Sub
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' These two lines run outside the Try, so an exception here leaves Page_Load unlogged.
        Login = Session("PWLOGIN")
        Utility = New TelnoVan.TelnoVan(Login)

        Try
            Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")
            InizializzaValori()


            ' Concatenating with "" turns a missing parameter into an empty string, so a first
            ' request without azione falls to Case Else and only sets up the containers.
            Select Case (Request("azione") & "").Trim
                Case "caricatabella"
                    StampaTabella()
                Case "caricatabellatestata"
                    StampaTabellaTestata()
                Case "caricatabelladettagli"
                    StampaTabellaFasiProduzione()
                Case "aprivisualizzafase"
                    StampaTabellaFasiProduzione_ApriFase()
                Case "chiudivisualizzafase"
                    StampaTabellaFasiProduzione_ChiudiFase()
                Case "caricatabelladescfasiprod"
                    StampaTabellaFasiProduzionePreviste()
                ' Two actions share one renderer, which can read Request("azione") again to tell
                ' them apart.
                Case "caricatabelladistinta", "eliminacomponentidistintamassivo"
                    StampaTabellaDistinta()
                Case "caricatabellaseriali", "espanditutto"
                    StampaTabellaSeriali()
                Case "caricatabellaimballi"
                    StampaTabellaImballi()
                Case "caricatabellaallegati"
                    StampaTabella_Allegati()
                Case "caricatabellanote"
                    StampaTabellaNote()
                Case "visualizzadifettosita"
                    VisualizzaDifettosita()
                Case "passamodalitamodifica"
                    PassaModalitaModifica()
                Case "passamodalitavisualizza"
                    PassaModalitaVisualizza()

                Case "tornaaselezione"
                    TornaASelezione()

                Case "tornaadesktop"
                    TornaADesktop()

                Case "caricatabellastampipressemescole"
                    ' The presses, moulds and compounds table is drawn only when
                    ' AzioniPresseStampiMescole returns False.
                    If AzioniPresseStampiMescole() = False Then StampaTabellaPresseStampiMescole()

                Case "caricatabellareportordine"
                    StampaTabellaReport()
                Case "stampafigli"
                    ' These locals exist only to be handed to StampaFigli; all start as Nothing
                    ' except the key, which starts empty.
                    Dim objConn As Odbc.OdbcConnection = Nothing
                    Dim sKey = ""
                    Dim sContainer As HtmlGenericControl = Nothing
                    Dim odic_MateriePrime As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.FasediProduzione) = Nothing
                    Dim odic_Ore As Dictionary(Of Integer, PWKernel.FunzioniOrdiniProduzione.RilevazioneOre) = Nothing
                    Dim odic_DatiFasi As Dictionary(Of String, PWKernel.FunzioniAnagrafiche.AnagraficaFasediProduzione) = Nothing

                    StampaFigli(objConn, sKey, sContainer, odic_MateriePrime, odic_Ore, odic_DatiFasi)
                Case "trasformaarrowdown"
                    TrasformaArrowDown()
                    AggiungiChiave("")

                Case "trasformaarrowright"
                    TrasformaArrowRight()
                    TogliChiave()

                ' This empty case keeps "chiudi" out of Case Else, so closing renders nothing
                ' instead of rebuilding the containers.
                Case "chiudi"

                Case Else
                    GeneraContainer()
            End Select

            'parte informazioni
            If Request("informazioni") <> "" Then
                ' This runs after every action, including "chiudi", whenever the request carries
                ' an informazioni value.
                LanciaWindowInformazioni(Request("informazioni"))
            End If
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try

    End Sub

    ''' <summary>
    ''' Any exception is logged and swallowed here, so Page_Load still dispatches with whatever
    ''' fields were set before the throw.
    ''' </summary>
    Private Sub InizializzaValori()
        Try

            ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
            ListaParametri = Utility.GetParameters(Request("app"), "", True)
            ListaModuli = Utility.GetUserModules(Request("app"), True, False)
            ListaModuliEtich = Utility.GetUserModules("GestioneEtichette", True, False)

            FunzioniOrdiniProduzione = New PWKernel.FunzioniOrdiniProduzione(Login)
            FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
            FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
            FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
            FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
            FunzioniLogistica = New PWKernel.FunzioniLogistica(Login)
            FunzioniStampe = New PWKernel.FunzioniStampe(Login)
            FunzioniElementi = New PWKernel.FunzioniElementi(Login)
            FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
            FunzioniMagazzino = New PWKernel.FunzioniMagazzino(Login)
            ' The function setting is read after the parameter setting and overrides it; with
            ' parameter "2" and function "3" the result is 3. A non-numeric value makes
            ' Integer.Parse throw, which skips the rest of the initialisation.
            NumeroDecimali = 0
            If ListaParametri.ContainsKey("NUMERODECIMALI") AndAlso (ListaParametri("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaParametri("NUMERODECIMALI"))
            End If
            If ListaFunzioni.ContainsKey("NUMERODECIMALI") AndAlso (ListaFunzioni("NUMERODECIMALI") & "").Trim <> "" Then
                NumeroDecimali = Integer.Parse(ListaFunzioni("NUMERODECIMALI"))
            End If

            ' A key of zero or less means no order was found; the exception message carries the
            ' requested key so the log shows which one.
            Ordine = FunzioniOrdiniProduzione.RecuperaRigaOrdineProduzione(Request("chiaveordine"), False, PWKernel.FunzioniCommenti.ModalitaRestituzioneNota.Nessuna)
            If Ordine.Chiave <= 0 Then
                Throw New Exception("er_RecuperaRigaOrdineProduzione_" & Request("chiaveordine"))
            End If

            ObjLinea = FunzioniAnagrafiche.RecuperaLineaProduzione(Ordine.LineaProduzione)
            If (ObjLinea.Codice & "").Trim = "" Then
                Throw New Exception("er_RecuperaLineaProduzione_" & Ordine.LineaProduzione)
            End If

            Dim oLock As New TelnoVan.TelnoVan.RecordLock
            ' The empty mode string lets the kernel choose the mode; the PassaModalita methods and
            ' StampaTabella call it again with an explicit mode.
            ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "")



            FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)

            ModalitaCommessa = False
            ' Boolean.Parse accepts only "True" or "False" in any case; other text throws and
            ' leaves the later settings at their earlier values.
            If ListaParametri.ContainsKey("MODALITACOMMESSA") AndAlso (ListaParametri("MODALITACOMMESSA") & "").Trim <> "" Then
                ModalitaCommessa = Boolean.Parse((ListaParametri("MODALITACOMMESSA") & "").Trim)
            End If

            MostraCommessa = False
            If ListaParametri.ContainsKey("MOSTRACOMMESSA") AndAlso (ListaParametri("MOSTRACOMMESSA") & "").Trim <> "" Then
                MostraCommessa = Boolean.Parse((ListaParametri("MOSTRACOMMESSA") & "").Trim)
            End If


        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Generazione Container"
    ''' <summary>
    ''' The three DIVs start empty, and the script added at the end fills Container1 through a POST
    ''' to this same control.
    ''' </summary>
    Private Sub GeneraContainer()
        Try
            Dim objContainer1 As New HtmlGenericControl("DIV")
            objContainer1.ID = "Container1"
            Me.Controls.Add(objContainer1)


            objContainer1 = New HtmlGenericControl("DIV")
            objContainer1.ID = "Container2"
            Me.Controls.Add(objContainer1)

            objContainer1 = New HtmlGenericControl("DIV")
            objContainer1.ID = "Container3"
            Me.Controls.Add(objContainer1)

            Dim objScristp As New HtmlGenericControl("SCRIPT")
            Dim Url As String = "app=" & Request("app")
            Url &= "&page=" & Request("page")
            ' A request asking for "modifica" opens the card straight into edit mode; anything
            ' else loads it in its default mode.
            If (Request("modalitascheda") & "") = "modifica" Then
                Url &= "&azione=passamodalitamodifica"
            Else
                Url &= "&azione=caricatabella"
            End If

            ' The container IDs are sent as ClientID plus suffix so later responses can find these
            ' DIVs on the client.
            Url &= "&container1=" & Me.ClientID & "_Container1"
            Url &= "&container2=" & Me.ClientID & "_Container2"
            Url &= "&container3=" & Me.ClientID & "_Container3"
            GeneraUrl(Url, False, True, False, True)

            ' A tab given in the request wins. Otherwise the function setting beats the parameter
            ' setting, and both are lowercased, with "testata" as the fallback.
            If (Request("tab") & "") <> "" Then
                Url &= "&tab=" & Request("tab")
            Else
                Dim sTab = "testata"
                If ListaParametri.ContainsKey("TABDEFAULTSCHEDAORDINE") AndAlso (ListaParametri("TABDEFAULTSCHEDAORDINE") & "").Trim <> "" Then
                    sTab = ListaParametri("TABDEFAULTSCHEDAORDINE").ToString.ToLower
                End If
                If ListaFunzioni.ContainsKey("TABDEFAULTSCHEDAORDINE") AndAlso (ListaFunzioni("TABDEFAULTSCHEDAORDINE") & "").Trim <> "" Then
                    sTab = ListaFunzioni("TABDEFAULTSCHEDAORDINE").ToString.ToLower
                End If
                Url &= "&tab=" & sTab
            End If

            ' The display mode follows the same order of precedence with "classica" as the
            ' default, but a value taken from the request is not lowercased.
            Dim sModalita = "classica"
            If (Request("modalitavisualizza") & "").Trim <> "" Then
                sModalita = Request("modalitavisualizza")
            Else
                If ListaParametri.ContainsKey("MODALITAVISUALIZZADEFAULT") AndAlso (ListaParametri("MODALITAVISUALIZZADEFAULT") & "").Trim <> "" Then
                    sModalita = ListaParametri("MODALITAVISUALIZZADEFAULT").ToString.ToLower
                End If
                If ListaFunzioni.ContainsKey("MODALITAVISUALIZZADEFAULT") AndAlso (ListaFunzioni("MODALITAVISUALIZZADEFAULT") & "").Trim <> "" Then
                    sModalita = ListaFunzioni("MODALITAVISUALIZZADEFAULT").ToString.ToLower
                End If
            End If
            Url &= "&modalitavisualizza=" & sModalita


            objScristp.InnerHtml = "AjaxExecute('" & Url & "','" & Me.ClientID & "_Container1','POST');"
            Me.Controls.Add(objScristp)

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Modalita visualizza/modifica"

    ''' <summary>
    ''' Switching mode redraws the whole card through StampaTabella.
    ''' </summary>
    Private Sub PassaModalitaVisualizza()
        Try
            Dim oLock As New TelnoVan.TelnoVan.RecordLock
            ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "VISUALIZZA")

            StampaTabella()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

    Private Sub PassaModalitaModifica()
        Try
            Dim oLock As New TelnoVan.TelnoVan.RecordLock
            ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "MODIFICA")

            StampaTabella()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        End Try
    End Sub

#End Region

#Region "Stampa Tabella"

    ''' <summary>
    ''' The connection stays open across the toolbar and all three rows because each builder
    ''' receives it; the Finally closes it when an exception skips the normal Close.
    ''' </summary>
    Private Sub StampaTabella()
        Dim objConn As New Odbc.OdbcConnection
        Try
            objConn.ConnectionString = Login.DBAziendaString
            objConn.Open()

            Dim objScript As New HtmlGenericControl("SCRIPT")
            ' The emitted script labels the browser tab with the order number, as in "Ord. 123".
            objScript.InnerHtml = Utility.CreaScriptAggirnaTab("Ord. " & Ordine.NumeroOrdine, "Ordine Produzione N° " & Ordine.NumeroOrdine, "")
            Me.Controls.Add(objScript)

            Dim oLock As New TelnoVan.TelnoVan.RecordLock
            ' The mode is set again from the current action, and the lock filled by that call is
            ' the one passed to the toolbar.
            If (Request("azione") & "") = "passamodalitavisualizza" Then
                ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "visualizza")
            ElseIf (Request("azione") & "") = "passamodalitamodifica" Then
                ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "modifica")
            Else
                ModalitaScheda = FunzioniOrdiniProduzione.ImpostaModalitaOrdineProduzione(Request("chiaveordine"), oLock, "")
            End If

            StampaTabella_ToolBar(objConn, oLock)

            ' The card is a full-width table of three stacked rows: the header with a bottom
            ' border, the tab bar, and the data area aligned to the top.
            Dim objTabella As New Table
            objTabella.Width = Unit.Percentage(100)
            objTabella.CellPadding = 0
            objTabella.CellSpacing = 0

            Dim objRiga As New TableRow
            Dim objCella As New TableCell
            objCella.Width = Unit.Percentage(100)
            objCella.Controls.Add(StampaTabella_Intestazione(objConn))
            objCella.Style.Add("border-bottom", "1px solid #999999")
            objRiga.Cells.Add(objCella)
            objTabella.Rows.Add(objRiga)

            objRiga = New TableRow
            objCella = New TableCell
            objCella.Width = Unit.Percentage(100)
            objCella.Controls.Add(StampaTabella_Tabs(objConn))
            objRiga.Cells.Add(objCella)
            objTabella.Rows.Add(objRiga)

            objRiga = New TableRow
            objCella = New TableCell
            objCella.VerticalAlign = VerticalAlign.Top
            objCella.Controls.Add(StampaTabella_ContainerDati(objConn))
            objRiga.Cells.Add(objCella)
            objTabella.Rows.Add(objRiga)

            Me.Controls.Add(objTabella)

            objConn.Close()
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            If objConn.State <> ConnectionState.Closed Then objConn.Close()
        End Try
    End Sub

#End Region

End Class
