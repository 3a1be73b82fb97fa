' Renders the sheet for one sales invoice in two phases. On a request with no recognised azione,
' GeneraContainer adds three empty DIVs and a script that calls AjaxExecute with an azione and the
' container IDs. Later requests carrying that azione go to PreparaTabella, which opens a company
' connection, sets the sheet mode through a record lock and hands off to one rendering routine per
' azione. InizializzaValori must run first in every request: it loads function and parameter
' lists, the invoice header named by chiavefattura, decimal settings and the causale. Its
' InizializzazioneOk flag blocks all further work except the two navigation actions.
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Collections.Generic

Partial Public Class SchedaFattura
	Inherits System.Web.UI.UserControl

	Dim ListaFunzioniDDT As Dictionary(Of String, String)
	Dim ListaFunzioniCommessa As Dictionary(Of String, String)
	Dim ListaParametriPegasoWeb As Dictionary(Of String, String)
	''' <summary>
	''' Filled only in PreparaTabella, and only when the header's EsenzioneIva is greater than zero;
	''' otherwise it stays Nothing.
	''' </summary>
	Dim EsenzioneInCorso As PWKernel.FunzioniElementi.DichiarazioneEsenzione

	Dim FunzioniDocumentale As PWKernel.FunzioniDocumentale
	Dim FunzioniOrdiniVendita As PWKernel.FunzioniOrdiniVendita
	Dim FunzioniDDTVendita As PWKernel.FunzioniDDTVendita
	Dim FunzioniProdotti As PWKernel.FunzioniProdotti
	Dim FunzioniControlloQualita As PWKernel.FunzioniControlloQualita
	Dim FunzioniCampagnePromozionali As PWKernel.FunzioniCampagnePromozionali
	Dim FunzioniStampe As PWKernel.FunzioniStampe
	Dim FunzioniContabilita As PWKernel.FunzioniContabilita
	Dim FunzioniElementi As PWKernel.FunzioniElementi
	Dim FunzioniResiComm As PWKernel.FunzioniResiComm
	''' <summary>
	''' The first three decimal counts start at 2 and are replaced by the matching parameter when it
	''' is present and not blank. NumeroDecimaliTotali is always 2 here.
	''' </summary>
	Private NumeroDecimaliValori As Integer
	Private NumeroDecimaliQuantita As Integer
	Private NumeroDecimaliSconti As Integer
	Private NumeroDecimaliTotali As Integer
	Private NumeroRigheAutocompletamento As Integer

	Dim ListaFunzioniDocumentale As Dictionary(Of String, String)
	Dim Causale As PWKernel.FunzioniAnagrafiche.CausaleVendita = Nothing
	Dim ListaModuliScadenziari As Dictionary(Of String, String)
	Dim FunzioniPegasoWeb As PWKernel.FunzioniPegasoWeb
	''' <summary>
	''' Comes from parameter IMPORTOFATTMINBOLLO, or 0 when the parameter is missing or empty.
	''' </summary>
	Private ImportoFatturaMinBollo As Decimal

	Dim FormatoDecimali As Globalization.NumberFormatInfo
	Dim truncateDesc As Boolean = False
	''' <summary>
	''' Becomes True only after the header, causale and enable checks in InizializzaValori have all
	''' passed.
	''' </summary>
	Private InizializzazioneOk As Boolean = False

	Public Sub New()
	End Sub

#Region "Inizializzazioni"
	''' <summary>
	''' A fixed ID keeps Me.ClientID predictable. The container IDs sent to the client are built as
	''' ClientID plus "_ContainerN", matching the client IDs ASP.NET gives the child DIVs inside
	''' this naming container.
	''' </summary>
	Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
		Me.ID = "SchedaFattura"
	End Sub

	Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
		Login = Session("PWLOGIN")
		Utility = New TelnoVan.TelnoVan(Login)
		Try
			Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneFattureVendita\Dictionary"), "application")
			InizializzaValori()
			' If initialisation failed, the request stops here, except for tornaaselezione and
			' tornaadesktop, which do not need the invoice loaded.
			If Not InizializzazioneOk AndAlso (Request("azione") & "") <> "tornaaselezione" AndAlso (Request("azione") & "") <> "tornaadesktop" Then Exit Sub

			' The IndexOf test accepts any azione containing "caricatabella", such as
			' caricatabellarighe or caricatabellanote, so every tab reload also goes through
			' PreparaTabella.
			If (Request("azione") & "").IndexOf("caricatabella") <> -1 OrElse (Request("azione") & "") = "passamodalitamodifica" OrElse (Request("azione") & "") = "passamodalitavisualizza" OrElse (Request("azione") & "") = "ordinarighefattura" OrElse (Request("azione") & "") = "impostaesenzconai" Then
				PreparaTabella()
				' When a request carries "informazioni", a PWWindow built from it is added on top
				' of the rendered table.
				If Request("informazioni") <> "" Then
					Me.Controls.Add(New WebWindow.PWWindow(Login, Language, ListaFunzioni, Request("informazioni"), Request, "", "", "", "", "", ""))
				End If
			ElseIf (Request("azione") & "") = "tornaaselezione" Then
				TornaASelezione()
			ElseIf (Request("azione") & "") = "tornaadesktop" Then
				TornaADesktop()
			Else
				' No recognised azione means the first load, which only builds the empty
				' containers and the script that asks for their content.
				GeneraContainer()
			End If
		Catch ex As Exception
			' Errors are logged with the user and not rethrown, so the response holds whatever
			' controls were added before the failure.
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub

	Private Sub InizializzaValori()
		Try
			ListaFunzioniDDT = Utility.GetFunctions("GestioneDDTVendita", "", True, False)
			ListaFunzioni = Utility.GetFunctions(Request("app"), "", True, False)
			ListaParametri = Utility.GetParameters(Request("app"), "", True)
			ListaParametriPegasoWeb = Utility.GetParameters("GestionePegasoweb", "CICLOATTIVO", True)
			ListaModuli = Utility.GetUserModules(Request("app"), True, False)
			ListaModuliConta = Utility.GetUserModules("Coge", True, False)
			FunzioniFattureVendita = New PWKernel.FunzioniFattureVendita(Login)
			FunzioniOrdiniVendita = New PWKernel.FunzioniOrdiniVendita(Login)
			ListaFunzioniCommessa = Utility.GetFunctions("GestioneCommessa", "", True, False)
			FunzioniDDTVendita = New PWKernel.FunzioniDDTVendita(Login)
			FunzioniProdotti = New PWKernel.FunzioniProdotti(Login)
			FunzioniDocumentale = New PWKernel.FunzioniDocumentale(Login)
			FunzioniControlloQualita = New PWKernel.FunzioniControlloQualita(Login)
			FunzioniCampagnePromozionali = New PWKernel.FunzioniCampagnePromozionali(Login)
			FunzioniStampe = New PWKernel.FunzioniStampe(Login)
			FunzioniAnagrafiche = New PWKernel.FunzioniAnagrafiche(Login)
			FunzioniContabilita = New PWKernel.FunzioniContabilita(Login)
			FunzioniElementi = New PWKernel.FunzioniElementi(Login)
			FunzioniResiComm = New PWKernel.FunzioniResiComm(Login)
			ListaFunzioniDocumentale = Utility.GetFunctions("GestioneDocumentale", "", True, False)
			TestataFatturaVendita = FunzioniFattureVendita.RecuperaTestataFatturaVendita(Request("chiavefattura"))
			FunzioniPegasoWeb = New PWKernel.FunzioniPegasoWeb(Login)
			' A key of zero or less means no header was found, so initialisation stops and
			' InizializzazioneOk stays False.
			If TestataFatturaVendita.Chiave <= 0 Then Throw New Exception("er_TestataFatturaVendita_" & Request("chiavefattura"))
			FormatoDecimali = New Globalization.NumberFormatInfo
			FormatoDecimali.CurrencyDecimalSeparator = ","
			NumeroDecimaliValori = 2
			If ListaParametri.ContainsKey("NUMERODECIMALIVALORI") AndAlso (ListaParametri("NUMERODECIMALIVALORI") & "").Trim <> "" Then
				NumeroDecimaliValori = Integer.Parse(ListaParametri("NUMERODECIMALIVALORI"))
			End If
			NumeroDecimaliQuantita = 2
			If ListaParametri.ContainsKey("NUMERODECIMALIQUANTITA") AndAlso (ListaParametri("NUMERODECIMALIQUANTITA") & "").Trim <> "" Then
				NumeroDecimaliQuantita = Integer.Parse(ListaParametri("NUMERODECIMALIQUANTITA"))
			End If
			NumeroDecimaliSconti = 2
			If ListaParametri.ContainsKey("NUMERODECIMALISCONTI") AndAlso (ListaParametri("NUMERODECIMALISCONTI") & "").Trim <> "" Then
				NumeroDecimaliSconti = Integer.Parse(ListaParametri("NUMERODECIMALISCONTI"))
			End If
			NumeroDecimaliTotali = 2
			NumeroRigheAutocompletamento = 4
			If ListaParametri.ContainsKey("RIGHEXAUTOCOMPLETAMENTO") AndAlso (ListaParametri("RIGHEXAUTOCOMPLETAMENTO") & "").Trim <> "" Then
				' The parameter string is converted to Integer implicitly, so a non-numeric value
				' also ends initialisation through the Catch.
				NumeroRigheAutocompletamento = ListaParametri("RIGHEXAUTOCOMPLETAMENTO")
			End If
			If TestataFatturaVendita.Chiave > 0 Then
				'RECUPERANO LA CAUSALE ASSOCIATA ALLA TESTATA
				Causale = FunzioniAnagrafiche.RecuperaCausaleVendita(TestataFatturaVendita.Causale)
				' A header whose causale cannot be resolved to a code aborts initialisation.
				If (Causale.Codice & "").Trim = "" Then Throw New Exception("er_Causale")
			End If
			If ListaParametri.ContainsKey("IMPORTOFATTMINBOLLO") AndAlso ListaParametri("IMPORTOFATTMINBOLLO") <> "" Then
				ImportoFatturaMinBollo = Decimal.Parse(ListaParametri("IMPORTOFATTMINBOLLO").Replace(",", "."), FormatoDecimali)
			Else
				ImportoFatturaMinBollo = 0
			End If
			If Login.ParametriAziendali.ContainsKey("TRUNCATEDESC") AndAlso (Login.ParametriAziendali("TRUNCATEDESC") & "").Trim <> "" Then
				' Boolean.Parse accepts only "True" or "False", in any case; any other text throws
				' and ends initialisation.
				truncateDesc = Boolean.Parse((Login.ParametriAziendali("TRUNCATEDESC") & "").Trim)
			End If
			AbilitaModifica = FunzioniFattureVendita.VerificaAbilitaFattura(TestataFatturaVendita)
			' A KO result rejects the invoice. The result is kept in AbilitaModifica for the later
			' rendering.
			If AbilitaModifica = TelnoVan.TelnoVan.stResult.KO Then Throw New Exception("er_VerificaAbilitaFattura_" & TestataFatturaVendita.Chiave)
			InizializzazioneOk = True
			' This runs after InizializzazioneOk is already True, so a failure here is logged but
			' does not block the page.
			ListaModuliScadenziari = Utility.GetUserModules("GestioneScadenziari", True, False)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub
#End Region

#Region "Controlli"
	Private Sub GeneraContainer()
		Try
			Dim newControl As HtmlGenericControl

			newControl = New HtmlGenericControl("DIV")
			newControl.ID = "Container1"
			Me.Controls.Add(newControl)
			newControl = New HtmlGenericControl("DIV")
			newControl.ID = "Container2"
			Me.Controls.Add(newControl)
			newControl = New HtmlGenericControl("DIV")
			newControl.ID = "Container3"
			Me.Controls.Add(newControl)


			Dim newScript As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
			Dim url As String = "app=" & Request("app")
			url &= "&page=" & Request("page")
			' A nonzero AvanzamentoPagamento always sends caricatabella, so the sheet never opens
			' straight into passamodalitamodifica, even when modalitascheda asks for it.
			If TestataFatturaVendita.AvanzamentoPagamento <> 0 Then
				url &= "&azione=caricatabella"
			ElseIf (Request("modalitascheda") & "") = "modifica" Then
				url &= "&azione=passamodalitamodifica"
			Else
				url &= "&azione=caricatabella"
			End If
			url = url & "&container1=" & Me.ClientID & "_Container1"
			url = url & "&container2=" & Me.ClientID & "_Container2"
			url = url & "&container3=" & Me.ClientID & "_Container3"
			' The display mode is chosen in this order: the request's modalitavisualizza, then the
			' MODALITARIGHE function value, then "classica".
			If (Request("modalitavisualizza") & "").Trim <> "" Then
				url = url & "&modalitavisualizza=" & (Request("modalitavisualizza") & "").Trim
			Else
				If ListaFunzioni.ContainsKey("MODALITARIGHE") AndAlso (ListaFunzioni("MODALITARIGHE") & "").Trim <> "" Then
					url = url & "&modalitavisualizza=" & (ListaFunzioni("MODALITARIGHE") & "").Trim
				Else
					url &= "&modalitavisualizza=classica"
				End If
			End If
			GeneraUrl(url, False, True, False, False)
			' The tab is appended after the GeneraUrl call. An explicit request tab wins;
			' otherwise the default is "righe" or the lower-cased TABDEFAULTSCHEDAFATTURA value.
			If (Request("tab") & "") <> "" Then
				url &= "&tab=" & Request("tab")
			Else
				Dim TabDefault As String = ""
				TabDefault = "righe"
				If ListaFunzioni.ContainsKey("TABDEFAULTSCHEDAFATTURA") AndAlso (ListaFunzioni("TABDEFAULTSCHEDAFATTURA") & "").Trim <> "" Then
					TabDefault = ListaFunzioni("TABDEFAULTSCHEDAFATTURA").ToString.ToLower
				End If
				' A default of "Riassunto" becomes "riassunto" after ToLower and is then replaced
				' by "righe".
				If TabDefault = "riassunto" Then TabDefault = "righe"
				url = url & "&tab=" & TabDefault
			End If

			' The generated script posts the built URL back into Container1, which starts the
			' second phase of the load.
			newScript.InnerHtml = "AjaxExecute('" & url & "','" & Me.ClientID & "_Container1','POST');"
			Me.Controls.Add(newScript)
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		End Try
	End Sub


	Private Sub PreparaTabella()
		Dim CnAzienda As New Odbc.OdbcConnection
		Try
			'CONNESIONE AL DB
			CnAzienda.ConnectionString = Login.DBAziendaString
			CnAzienda.Open()
			Dim newScript As HtmlGenericControl = New HtmlGenericControl("SCRIPT")
			' The script sets the client tab caption, using the invoice number, before any table
			' is rendered.
			newScript.InnerHtml = Utility.CreaScriptAggirnaTab("Fatt. " & TestataFatturaVendita.NumeroFattura, "Fattura Vendita N° " & TestataFatturaVendita.NumeroFattura, "")
			Me.Controls.Add(newScript)

			Dim Modifica As Boolean = False
			' Editing needs GESTISCIFATTURE to be true both as a parameter and as a function. A
			' blank or missing entry counts as false, and a non-boolean value throws.
			If ListaParametri.ContainsKey("GESTISCIFATTURE") AndAlso (ListaParametri("GESTISCIFATTURE") & "").Trim <> "" AndAlso Boolean.Parse(ListaParametri("GESTISCIFATTURE") & "") AndAlso ListaFunzioni.ContainsKey("GESTISCIFATTURE") AndAlso (ListaFunzioni("GESTISCIFATTURE") & "").Trim <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIFATTURE") & "") Then Modifica = True
			' A pre-invoice can also be edited when only the GESTISCIPREFATTURE function is true.
			If Not Modifica AndAlso TestataFatturaVendita.PreFattura Then
				If ListaFunzioni.ContainsKey("GESTISCIPREFATTURE") AndAlso ListaFunzioni("GESTISCIPREFATTURE") <> "" AndAlso Boolean.Parse(ListaFunzioni("GESTISCIPREFATTURE") & "") Then
					Modifica = True
				End If
			End If
			Dim ObjRecordLock As New TelnoVan.TelnoVan.RecordLock


			If (Request("azione") & "") = "passamodalitavisualizza" Then
				ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), ObjRecordLock, "visualizza")
			ElseIf (Request("azione") & "") = "passamodalitamodifica" AndAlso Modifica Then
				ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), ObjRecordLock, "modifica")
			Else
				ModalitaScheda = FunzioniFattureVendita.ImpostaModalitaFattureVendita(Request("chiavefattura"), ObjRecordLock, "")
			End If
			If TestataFatturaVendita.EsenzioneIva > 0 Then
				EsenzioneInCorso = FunzioniElementi.PrelevaDichiarazioneEsenzione(CnAzienda, TestataFatturaVendita.EsenzioneIva)
			ElseIf TestataFatturaVendita.EsenzioneIva = -1 Then
			End If
			'RECUPERANO LA CAUSALE ASSOCIATA ALLA TESTATA
			Dim CausaleVendita As New PWKernel.FunzioniAnagrafiche.CausaleVendita
			' With a blank causale, an empty CausaleVendita is passed to the renderers. A
			' non-blank code that does not resolve aborts the whole render.
			If (TestataFatturaVendita.Causale & "").Trim <> "" Then
				CausaleVendita = FunzioniAnagrafiche.RecuperaCausaleVendita(CnAzienda, (TestataFatturaVendita.Causale & "").Trim)
				If (CausaleVendita.Codice & "").Trim = "" Then Throw New Exception("er_RecuperaCausaleVendita_" & (TestataFatturaVendita.Causale & "").Trim)
			End If
			' The full-sheet actions draw the toolbar and the whole table. Each caricatabella tab
			' action draws only its own section, and both ordinarighefattura and impostaesenzconai
			' redraw the rows.
			Select Case Request("azione") & ""
				Case "caricatabella", "passamodalitamodifica", "passamodalitavisualizza"
					StampaTabella_ToolBar(CnAzienda, ObjRecordLock, CausaleVendita)
					StampaTabella(CnAzienda, CausaleVendita)
				Case "caricatabellatestata"
					StampaTabellaTestata(CnAzienda, CausaleVendita)
				Case "caricatabellarighe", "impostaesenzconai"
					StampaTabellaRighe(CnAzienda)
				Case "caricatabellaallegati"
					StampaTabella_Allegati(CnAzienda)
				Case "caricatabellanote"
					StampaTabellaNote(CnAzienda)
				Case "caricatabelladocumentilegati"
					StampaTabellaDocumentiLegati(CnAzienda)
				Case "caricatabellafattelettronica"
					StampaTabellaFatturazioneElettronica(CnAzienda)
				Case "ordinarighefattura"
					StampaTabellaRighe(CnAzienda)
			End Select
			' The locked-record window is shown only when entering edit mode and the lock belongs
			' to a different session than the current login.
			If (Request("azione") & "") = "passamodalitamodifica" AndAlso ObjRecordLock.isLock AndAlso ObjRecordLock.UserCode <> Login.SessionID Then
				LanciaWindowRecordBloccato(ObjRecordLock.UserCode)
			End If
			CnAzienda.Close()
		Catch ex As Exception
			Utility.LogRecord(ex, Login.Utente)
		Finally
			If CnAzienda.State <> ConnectionState.Closed Then CnAzienda.Close()
		End Try
	End Sub

#End Region
End Class
