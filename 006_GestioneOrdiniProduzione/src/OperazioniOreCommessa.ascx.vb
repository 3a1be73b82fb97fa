' A user control that handles work-entry requests by their "azione" value: single insert, block
' insert, weekly insert, modify and delete. On each load it reads the login from session, builds
' the utility, loads the language dictionary, and then calls InizializzaValori before dispatching.
' For insert and modify, any request where "confermato" is not "true" only builds the input
' window. A confirmed request is validated first: a non-empty message rebuilds the window and adds
' a PWWindow carrying that message, while an empty message runs the write. Exceptions are logged
' against the current user and never rethrown.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports PWKernel
Imports TelnoVan
Imports TelnoVan.TelnoVan
Imports TelnoVan.Extensions
Imports ControlliGrafici
Imports WebWindow

 
Partial Public Class OperazioniOreCommessa
  Inherits System.Web.UI.UserControl

  ''' <summary>
  ''' Reassigned from Session("PWLOGIN") on every load; the helper objects and every log call depend
  ''' on it.
  ''' </summary>
  Dim Login As TelnoVan.TelnoVan.StrutturaLogin
  Dim Utility As TelnoVan.TelnoVan
  Dim Language As Dictionary(Of String, String)

  Dim ListaFunzioni As Dictionary(Of String, String)
  Dim ListaParametri As Dictionary(Of String, String)

  Dim FunzioniOrdiniProduzione As FunzioniOrdiniProduzione
  Dim FunzioniAnagrafiche As FunzioniAnagrafiche
  Dim FunzioniHR As FunzioniHR

  ''' <summary>
  ''' Only CurrencyDecimalSeparator is set to a comma, so any other separator keeps the
  ''' NumberFormatInfo default.
  ''' </summary>
  Dim FormatoDecimali As Globalization.NumberFormatInfo
  Dim NumeroDecimali As Integer
  Dim NumeroDecimaliQuantita As Integer

  'alcune funzioni
  Dim MOSTRA_COMMESSA As Boolean 'PARAMETRO MOSTRA_COMMESSA PER OPERATORE PER SVILUPPATORE
  Dim INSERISCI_MULTI_LAVORAZIONI As Boolean ' PERMETTE DI VISUALIZZARE LA TABELLA CHE PERMETTE INSERIRE PIU' LAVORAZIONI
  Dim GESTISCI_TUTTI_DIPENDENTI As Boolean 'UTILIZZATO PER IDENTIFICARE SE GLI OPERATORI EFFETTUANO DEI DI INSERIMENTO PER PIU DIPENDENTI
  Dim GESTISCI_INTERO_ANNO As Boolean 'UTILIZZATO PER IDENTIFICARE SE GLI OPERATORI PER IDENTIFICARE SE GLI OPERATORI EFFETTUANO DEI DI INSERIMENTO DI CONSUNTIVAZIONE A INTERO ANNO
  Dim SOLO_IMPIANTO_DEFAULT As Boolean 'PARAMETRO CHE DICE SE SUL DROPDOWNLAVORAZIONE DEVE APPARIRE SOLO L'IMPIANTO DEFAULT SALVATO NELLA TABELLA RISORSE.
  Dim FILTRA_SEDE_IMPIANTI As Boolean ' PARAMETRO DEBE DECIDERE SE VISUALIZZARE CON ISCRIZIONE NEL DIPENDENTE OPPURE CON ISCRIZIONE NELLE LAVORAZIONI 

  Public Sub New()
  End Sub

  Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
    ' A fixed ID keeps ClientID predictable, and GeneraWindowLavorazione builds the Enter-key
    ' target from ClientID.
    Me.ID = "OperazioniOreCommessa"

  End Sub

  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    Login = Session("PWLOGIN")
    Utility = New TelnoVan.TelnoVan(Login)

    Try
      ' The dictionary is loaded before InizializzaValori, so if loading fails the catch skips
      ' both initialization and dispatch.
      Language = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\GestioneOrdiniProduzione\Dictionary"), "application")

      'inizializzo le funzioni richieste dalla pagina
      InizializzaValori()

      ' Appending "" turns a missing parameter into an empty string, which matches no case, so
      ' nothing is rendered.
      Dim azione As String = (Request("azione") & "").Trim.ToLower

      Select Case azione
        Case "inseriscilavorazione"
          If (Request("confermato") & "") = "true" Then
            Dim tipolavorazione As String = ""
            ' Whatever tipolavorazione holds after validation is forwarded to the PWWindow only in
            ' this insert branch; the modify branch discards it.
            Dim result As String = ControllaDatiLavorazione(tipolavorazione)

            If result = "" Then
              InserisciLavorazione()
            Else
              GeneraWindowLavorazione()
              Controls.Add(New PWWindow(Login, Language, ListaFunzioni, result, Request, tipolavorazione))
            End If
          Else
            GeneraWindowLavorazione()
          End If
        Case "inseriscibloccolavorazione"
          If (Request("confermato") & "") = "true" Then
            Dim result As String = ControllaDatiLavorazioni_Blocco()

            If result = "" Then
              InserisciBloccoLavorazioni()
            Else
              GeneraWindowLavorazioni_Blocco()
              Controls.Add(New PWWindow(Login, Language, ListaFunzioni, result, Request))
            End If
          Else
            GeneraWindowLavorazioni_Blocco()
          End If
        Case "inseriscilavorazionesettimana"
          If (Request("confermato") & "") = "true" Then
            Dim result As String = ControllaDatiLavorazioneSettimana()

            If result = "" Then
              InserisciLavorazioniSettimana()
            Else
              GeneraWindowLavorazioneSettimana()
              Controls.Add(New PWWindow(Login, Language, ListaFunzioni, result, Request))
            End If
          Else
            GeneraWindowLavorazioneSettimana()
          End If
        Case "modificalavorazione"
          If (Request("confermato") & "") = "true" Then
            Dim tipolavorazione As String = ""
            Dim result As String = ControllaDatiLavorazione(tipolavorazione)

            If result = "" Then
              ModificaLavorazione()
            Else
              GeneraWindowModificaLavorazione()
              Controls.Add(New PWWindow(Login, Language, ListaFunzioni, result, Request))
            End If
          Else
            GeneraWindowModificaLavorazione()
          End If
        ' Delete has three states: "true" deletes, "false" goes back to the list, and any other
        ' value shows the confirmation window.
        Case "eliminalavorazione"
          If (Request("confermato") & "") = "true" Then
            EliminaLavorazione()
          ElseIf (Request("confermato") & "") = "false" Then
            VaiGestioneLavorazioni("")
          Else
            GeneraWindowEliminaLavorazione()
          End If
      End Select
    Catch ex As Exception
      ' Because the error is swallowed, the page still renders whatever controls were added before
      ' the failure.
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub


  Private Sub InizializzaValori()
    Try
      ' The "app" request value selects which application's functions and parameters are read.
      ListaFunzioni = Utility.GetFunctions(Request("app"), "", True)
      ListaParametri = Utility.GetParameters(Request("app"), "", True)

      FunzioniOrdiniProduzione = New FunzioniOrdiniProduzione(Login)
      FunzioniAnagrafiche = New FunzioniAnagrafiche(Login)
      FunzioniHR = New FunzioniHR(Login)

      FormatoDecimali = New Globalization.NumberFormatInfo
      FormatoDecimali.CurrencyDecimalSeparator = ","

      ' If NUMERODECIMALI is absent, it falls back to 2, while NUMERODECIMALIQUANTITA relies on
      ' GetInt's own default.
      NumeroDecimali = ListaFunzioni.GetInt("NUMERODECIMALI", 2)
      NumeroDecimaliQuantita = ListaParametri.GetInt("NUMERODECIMALIQUANTITA")

      'alcune funzioni
      MOSTRA_COMMESSA = ListaParametri.GetFlag("MOSTRACOMMESSA")
      INSERISCI_MULTI_LAVORAZIONI = ListaParametri.GetFlag("INSERISCIMULTILAVORAZIONI")
      GESTISCI_TUTTI_DIPENDENTI = ListaFunzioni.GetFlag("GESTISCITUTTIDIPENDENTI")
      GESTISCI_INTERO_ANNO = ListaFunzioni.GetFlag("GESTISCIINTEROANNO")
      SOLO_IMPIANTO_DEFAULT = ListaParametri.GetFlag("SOLOIMPIANTODEFAULT")
      FILTRA_SEDE_IMPIANTI = ListaParametri.GetFlag("FILTRASEDEIMPIANTO")
    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

  Private Sub GeneraWindowLavorazione()
    Try
      ' Only the text "true", after trimming and lowercasing, enables detailed mode: " TRUE "
      ' gives true, but "1" gives false.
      Dim dettagliato As Boolean = ((Request("dettagliato") & "").Trim.ToLower = "true")

      'creo la window di conferma
      Dim wnd As New WebWindow.WebWindow(Login, "windowlavorazione", True, Request("container2"))
      wnd.Title = Language.Translate(If(dettagliato, "inseriscidettagliato", "inserisci"))
      wnd.Width = 800
      ' The extra height (500 instead of 300) makes room for the multi-entry table when
      ' INSERISCI_MULTI_LAVORAZIONI is on.
      wnd.Height = If(INSERISCI_MULTI_LAVORAZIONI, 500, 300)

      GeneraWindowLavorazione_Tabella(wnd, dettagliato)

      'Ne disabilito i tasti quando la chiudo
      wnd.OnCloseWindow &= "DeActivateActionKeyList('windowlavorazione');DeActivateFunctionKeyList('toolwindowlavorazione');"

      Controls.Add(wnd)

      ' Enter inside "windowlavorazione" targets the confirm button whose id is this control's
      ' ClientID plus "_ButtonConferma".
      Dim keymanager As New ControlliGrafici.KeyboardManager(Login,
                                                             New KeyboardManager.KeyboardButtonsListAction With {.EnterKey = ClientID & "_ButtonConferma"}, "windowlavorazione")
      Controls.Add(keymanager)
      Dim keymanager2 As New ControlliGrafici.KeyboardManager(Login, New KeyboardManager.KeyboardButtonsListFunction, "toolwindowlavorazione")
      Controls.Add(keymanager2)

      ' Three empty DIVs with fixed IDs are added after the window, so any client code can look
      ' them up by those IDs.
      Dim Container4 As New HtmlControls.HtmlGenericControl("DIV")
      Container4.ID = "Container4"
      Controls.Add(Container4)

      Dim Container5 As New HtmlControls.HtmlGenericControl("DIV")
      Container5.ID = "Container5"
      Controls.Add(Container5)

      Dim Container6 As New HtmlControls.HtmlGenericControl("DIV")
      Container6.ID = "Container6"
      Controls.Add(Container6)

    Catch ex As Exception
      Utility.LogRecord(ex, Login.Utente)
    End Try
  End Sub

End Class
