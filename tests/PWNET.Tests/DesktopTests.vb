' The desktop (017 PWNET.Desktop) hosted as Default.aspx hosts it, behind the licence: a test login (validLicense, Ambiente)
' of a user of its own, with one tab, one application and its access; one test per job of the dashboard.
Public Class DesktopTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own user "d" plus 9 hex
    ''' characters, and with it its own application and widget codes.
    ''' </summary>
    Private ReadOnly U As String = "d" & Guid.NewGuid.ToString("N").Substring(0, 9)
    ''' <summary>
    ''' Both codes are derived from U: U "d1a2b3c4d5" gives App "TDd1a2b3c4d5" and W "Wd1a2b3c4d5".
    ''' Cleanup can therefore find them by exact value.
    ''' </summary>
    Private ReadOnly App As String = "TD" & U, W As String = "W" & U
    ''' <summary>
    ''' Key of the tab seeded in New. Tests derive further keys from it (Tab+1000, Tab+2000) and
    ''' compare links against it.
    ''' </summary>
    Private ReadOnly Tab As Integer

    ' Desktop as its markup makes it (AutoEventWireup false) with the test login put in the session before its Page_Load reads it.
    Private Class Scrivania : Inherits PWNET.Desktop
        Public Accesso As StrutturaLogin
        Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
            Get
                Return False
            End Get
        End Property
        Protected Overrides Sub OnLoad(e As EventArgs)
            Session("PWLOGIN") = Accesso
            MyBase.OnLoad(e)
        End Sub
    End Class

    ''' <summary>
    ''' Every test starts from the same state: dictionary present, one tab of the user, one
    ''' described application and its access row. Dispose removes all of it.
    ''' </summary>
    Sub New()
        Dim D = Path.Combine(Host.Root, "Dictionary")
        If Not Directory.Exists(D) Then
            Directory.CreateDirectory(D)
            For Each F In Directory.GetFiles(Path.Combine(Repo, "017_PWNET", "src", "Dictionary")) : File.Copy(F, Path.Combine(D, Path.GetFileName(F))) : Next
        End If
        ' MAX+1 over all tabs, not only the user's, so the key is unused at the time of the read
        ' whatever other users own.
        Tab = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_dashboard_tab"))
        ' Order 0 with 6 columns by 3 rows, in group AMMINISTRAZIONE and company '01', the same as
        ' the access row inserted below.
        Sql("INSERT INTO pw_dashboard_tab (CHIAVE,DESCRIZIONE,DESCRIZIONELUNGA,ICONA,ORDINE,UTENTE,GRUPPO,COLONNE,RIGHE,DITTA) VALUES (?,'Vendite','Tab di prova','IconDiv Vendite',0,?,'AMMINISTRAZIONE',6,3,'01')", Tab, U)
        Sql("INSERT INTO an_app_desc (PROGRAMMA,MODULO,LINGUA,VALORE,ICONA,URL,ARGOMENTO) VALUES (?,'','IT','Applicazione di prova','Fatture',?,'')", App, "Default.aspx?app=" & App & "&page=3")
        Sql("INSERT INTO pw_accessi_mod (AZIENDA,GRUPPO,UTENTE,PROGRAMMA,MODULO,ABILITATO) VALUES ('01','AMMINISTRAZIONE',?,?,'','true')", U, App)
    End Sub

    ''' <summary>
    ''' Grid and icon rows go first, matched both by Tab and by any tab of U. Rows of the seeded tab
    ''' are still removed after a test has deleted the tab row itself, as RemoveTabDeletesTheRow
    ''' does.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each T In {"pw_dashboard_gri", "pw_dashboard_icon"} : Sql("DELETE FROM " & T & " WHERE CHIAVETAB=? OR CHIAVETAB IN (SELECT CHIAVE FROM pw_dashboard_tab WHERE UTENTE=?)", Tab, U) : Next
        ' Per-user rows come next: tabs added by tests, notifications addressed to U, access
        ' rights and widget settings.
        For Each Q In {"DELETE FROM pw_dashboard_tab WHERE UTENTE=?", "DELETE FROM pw_notifiche WHERE UTENTENOTIFICA=?", "DELETE FROM pw_accessi_mod WHERE UTENTE=?", "DELETE FROM pw_widget_conf WHERE UTENTE=?"}
            Sql(Q, U)
        Next
        ' Rows keyed by the application code, then the widget row keyed by W, which only the tests
        ' that call Widget or insert W create.
        For Each Q In {"DELETE FROM an_app_desc WHERE PROGRAMMA=?", "DELETE FROM an_app_conf WHERE PROGRAMMA=?"} : Sql(Q, App) : Next
        Sql("DELETE FROM an_widget WHERE CODICE=?", W)
    End Sub

    ' The desktop serving ExecuteAjax.aspx?app=pwnetdesktop&container1=C1&container2=C2&Query.
    Private Function Desktop(Query As String) As String
        Dim L = Login()
        ' DescrizioneUtente is set so that the greeting can be checked word for word, "Benvenuto
        ' Utente Desktop" with two spaces.
        L.Utente = U : L.DescrizioneUtente = "Utente Desktop"
        ' The markup is HTML-decoded so assertions can write & and quotes plainly.
        ' NotificationTitleShowsAsText calls Schermo directly to see the encoded form.
        Return HttpUtility.HtmlDecode(Schermo(New Scrivania With {.Accesso = L}, "app=pwnetdesktop&container1=C1&container2=C2&" & Query))
    End Function

    ''' <summary>
    ''' Adds W as an 'istogramma' widget of App on page 2 and places it on the seeded tab at
    ''' Coordinata, 2 by 2, under the KWIDGET the caller picks. The request URL must later echo that
    ''' KWIDGET.
    ''' </summary>
    Private Sub Widget(Coordinata As String, KWidget As Integer)
        Sql("INSERT INTO an_widget (CODICE,DESCRIZIONE,PROGRAMMA,TIPO,PAGINA,DITTA) VALUES (?,'Fatturato mensile',?,'istogramma','2','')", W, App)
        Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,KWIDGET,DITTA) VALUES (?,?,'2,2','widget',?,?,'01')", Tab, Coordinata, W, KWidget)
    End Sub

    Private Function Notifica(Titolo As String, Quando As Date) As String
        ' The key is MAX+1 among DESKTEST rows only. The returned "key-DESKTEST" form is what
        ' combochiaveprog takes, e.g. key 4 gives "4-DESKTEST". Callers split on "-" to get the
        ' number back.
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_notifiche WHERE PROGRAMMAORIGINE='DESKTEST'"))
        Sql("INSERT INTO pw_notifiche (DITTA,CHIAVE,PROGRAMMAORIGINE,TITOLONOTIFICA,DESCNOTIFICA,UTENTENOTIFICA,DATAORANOTIFICA,DATAORANOTIFICAORIGINALE,DATACREAZIONE,USERCREAZIONE) VALUES ('01',?,'DESKTEST',?,?,?,?,?,NOW(),'pwnet')",
            K, Titolo, "Testo di " & Titolo, U, Quando, Quando)
        Return K & "-DESKTEST"
    End Function

    <Fact>
    Public Sub DashboardShowsTabsIconsAndWidgets()
        ' A second tab of the user at Tab+1000, order 1, 10 by 4, so the tab list has two entries.
        Sql("INSERT INTO pw_dashboard_tab (CHIAVE,DESCRIZIONE,ORDINE,UTENTE,GRUPPO,COLONNE,RIGHE,DITTA) VALUES (?,'Magazzino',1,?,'AMMINISTRAZIONE',10,4,'01')", Tab + 1000, U)
        Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,PAGINAAPPLICAZIONE,DITTA) VALUES (?,'0,0','1,1','link',?,'3','01')", Tab, App)
        ' KWIDGET 7 here is the value the assertion below expects as &kwidget=7 in the widget's
        ' request.
        Widget("2,0", 7)
        ' showdashboard draws only the frame. Its mostradesktop call ends at tabselezionato= with
        ' no value and targets Desktop_ContainerDesktop.
        Dim H = Desktop("azione=showdashboard")
        Assert.Contains("id=""Desktop_DashBoardMain""", H)
        Assert.Contains("azione=mostradesktop&tabselezionato=','Desktop_ContainerDesktop','POST');", H)
        Assert.Contains("&containerwindowaggiungiicona=Desktop_DivWindowAggiungiIcona", H)
        Assert.Contains("container1=Desktop_RisultatoRicerca&container2=C2&azione=bloccoricerca", H)
        ' Without tabselezionato, the expected markup links to Tab+1000 as another tab and gives
        ' the edit link for Tab, so the order-0 tab is the one drawn.
        H = Desktop("azione=mostradesktop&containerdesktop=CD&containerwindowaggiungiicona=CW")
        Assert.Contains("Vendite", H) : Assert.Contains("Magazzino", H) : Assert.Contains("Benvenuto  Utente Desktop", H)
        Assert.Contains("&azione=showdashboard&tabselezionato=" & (Tab + 1000), H)
        Assert.Contains("azione=mostradesktop&modalitadesktop=modifica&container1=C1&container2=C2&tabselezionato=" & Tab, H)
        Assert.Contains("top.AggiornamentoHeader('nuovatab','Default.aspx?app=" & App & "&page=3'", H)
        Assert.Contains("AjaxExecute('app=GestioneWidget&page=2&codwidget=" & W & "&idcontrollo=Widget20&stile=istogramma&altezza=200&larghezza=200", H)
        Assert.Contains("&kwidget=7','Desktop_DivWidget20','POST');", H)
        ' Log() is either empty or free of U. The log is also the failure message, so a failure
        ' shows what was written.
        Assert.True(Log() = "" OrElse Not Log().Contains(U), Log())
    End Sub

    <Fact>
    Public Sub DesktopIconOpensTheApplicationPage()
        ' Maps App's page 3 to an ascx path. The page in the link must resolve through
        ' GetApplicationPageConfiguration to exactly this path.
        Sql("INSERT INTO an_app_conf (PROGRAMMA,PAGINA,TITLE,ASCX) VALUES (?,3,'Prova','Applications/TestDesk/Prova.ascx')", App)
        Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,PAGINAAPPLICAZIONE,DITTA) VALUES (?,'1,1','1,1','link',?,'3','01')", Tab, App)
        Dim H = Desktop("azione=mostradesktop&tabselezionato=" & Tab)
        ' Application code and page are parsed from the icon's AggiornamentoHeader call rather
        ' than rebuilt, so the check covers what the link really carries.
        Dim M = Regex.Match(H, "top\.AggiornamentoHeader\('nuovatab','Default\.aspx\?app=([^&']+)&page=(\d+)'")
        Assert.True(M.Success, H)
        Dim L = Login() : L.Utente = U
        Assert.Equal("Applications/TestDesk/Prova.ascx", New TelnoVan.TelnoVan(L).GetApplicationPageConfiguration(M.Groups(1).Value, CInt(M.Groups(2).Value)).Ascx)
        ' A text search on "di prova" must find the application through its description
        ' "Applicazione di prova" and offer the same link.
        H = Desktop("azione=bloccoricerca&valore=di prova")
        Assert.Contains("top.AggiornamentoHeader('nuovatab','Default.aspx?app=" & App & "&page=3'", H)
        Assert.Contains("Applicazione di prova", H)
    End Sub

    <Fact>
    Public Sub SearchBlockListsTheNotificationsOfToday()
        ' Dated Now, so the notification is one of today's. bloccoricerca without a search value
        ' must list it with mark-as-read and info links keyed by K.
        Dim K = Notifica("Ordine da approvare", Now)
        Dim H = Desktop("azione=bloccoricerca")
        Assert.True(H.Contains("Ordine da approvare"), H & Log())
        Assert.Contains("&azione=segnacomeletto&cercanotifica=&combochiaveprog=" & K, H)
        Assert.Contains("&azione=infonotifica&cercanotifica=&provenienza=cascade&combochiaveprog=" & K, H)
    End Sub

    <Fact>
    Public Sub TabWindowListsTheTabs()
        ' The delete link posts into C2 and returns to windowgestionetab. The add link reads the
        ' new name client side from Desktop_textnuovotab.
        Dim H = Desktop("azione=windowgestionetab")
        Assert.Contains("Vendite", H)
        Assert.Contains("&azione=eliminatab&container1=C1&container2=C2&chiave=" & Tab & "','C2','POST','windowgestionetab');", H)
        Assert.Contains("&azione=windowgestionetab&container1=C1&container2=C2&modalita=modifica&chiave=" & Tab, H)
        Assert.Contains("&azione=aggiungitab&container1=C1&container2=C2&valore='+ encodeURIComponent($('Desktop_textnuovotab').value)", H)
        H = Desktop("azione=windowgestionetab&modalita=modifica&chiave=" & Tab)
        Assert.Contains("id=""Desktop_textmodificatab""", H)
        Assert.Contains("&azione=modificatab&container1=C1&container2=C2&chiave=" & Tab, H)
    End Sub

    <Fact>
    Public Sub AddTabWritesTheRow()
        ' The expected "Acquisti/8/2/1" is name/columns/rows/order. The order is 1 because the
        ' seeded tab holds 0.
        Dim H = Desktop("azione=aggiungitab&valore=Acquisti&colonne=8&righe=2")
        Assert.Contains("Acquisti", H)
        Assert.Equal("Acquisti/8/2/1", Sql("SELECT CONCAT(DESCRIZIONE,'/',COLONNE,'/',RIGHE,'/',ORDINE) FROM pw_dashboard_tab WHERE UTENTE=? AND CHIAVE<>?", U, Tab))
        ' An empty name gives the message, and the count of 2 (seeded tab plus Acquisti) shows it
        ' wrote no row.
        Assert.Contains("indicare un nome per la tab", Desktop("azione=aggiungitab&valore=&colonne=8&righe=2"))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM pw_dashboard_tab WHERE UTENTE=?", U)))
    End Sub

    <Fact>
    Public Sub EditTabUpdatesTheRow()
        Dim H = Desktop("azione=modificatab&chiave=" & Tab & "&valore=Vendite Italia&colonne=7&righe=5")
        Assert.Contains("Vendite Italia", H)
        ' Only the row with key Tab is read, so name, columns and rows must all have changed in
        ' place.
        Assert.Equal("Vendite Italia/7/5", Sql("SELECT CONCAT(DESCRIZIONE,'/',COLONNE,'/',RIGHE) FROM pw_dashboard_tab WHERE CHIAVE=?", Tab))
    End Sub

    <Fact>
    Public Sub RemoveTabDeletesTheRow()
        ' The answer redraws the tab window. Vendite was the user's only tab, so it must no longer
        ' appear.
        Dim H = Desktop("azione=eliminatab&chiave=" & Tab)
        Assert.Contains("windowgestionetab", H)
        Assert.DoesNotContain("Vendite", H)
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM pw_dashboard_tab WHERE CHIAVE=?", Tab)))
    End Sub

    <Fact>
    Public Sub AddIconWritesTheRow()
        Dim H = Desktop("azione=aggiungiicona&tabselezionato=" & Tab & "&programma=" & App)
        ' The key written by aggiungiicona is read back. Null would mean no row for this tab and
        ' program.
        Dim K = Sql("SELECT CHIAVE FROM pw_dashboard_icon WHERE CHIAVETAB=? AND PROGRAMMA=?", Tab, App)
        Assert.NotNull(K)
        Assert.Contains("&azione=eliminaicona&container1=C1&container2=C2&chiave=" & K & "&tabselezionato=" & Tab, H)
        Assert.Contains("Applicazione di prova", H)
        ' Once App has an icon on the tab, it is no longer offered in the list of applications to
        ' add.
        Assert.DoesNotContain("&programma=" & App, H)
    End Sub

    <Fact>
    Public Sub RemoveIconDeletesTheRow()
        ' MAX+1 over every icon, since icon keys are not scoped by tab.
        Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_dashboard_icon"))
        Sql("INSERT INTO pw_dashboard_icon (CHIAVE,ORDINE,CHIAVETAB,PROGRAMMA,DITTA) VALUES (?,0,?,?,'01')", K, Tab, App)
        Dim H = Desktop("azione=eliminaicona&tabselezionato=" & Tab & "&chiave=" & K)
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM pw_dashboard_icon WHERE CHIAVE=?", K)))
        ' After removal, App is offered again for adding, the reverse of AddIconWritesTheRow.
        Assert.Contains("&azione=aggiungiicona&container1=C1&container2=C2&programma=" & App & "&tabselezionato=" & Tab, H)
    End Sub

    <Fact>
    Public Sub IconWindowListsTheRestPastAnIconWithoutItsApplication()
        ' an icon whose program has no description any more, then one of a program whose code holds the test's own
        Sql("INSERT INTO an_app_desc (PROGRAMMA,MODULO,LINGUA,VALORE,ICONA,URL,ARGOMENTO) VALUES (?,'','IT','Applicazione estesa','Fatture','','')", App & "X")
        Try
            ' Two icons: "ZZ" & U has no description row, and App & "X" has one. The second
            ' program's code contains App's code as a prefix.
            Dim K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_dashboard_icon"))
            Sql("INSERT INTO pw_dashboard_icon (CHIAVE,ORDINE,CHIAVETAB,PROGRAMMA,DITTA) VALUES (?,0,?,?,'01'),(?,1,?,?,'01')", K, Tab, "ZZ" & U, K + 1, Tab, App & "X")
            ' chiave=0 matches neither new icon, so the call only redraws the window. App must
            ' still be offered, so the App & "X" icon does not count as App.
            Dim H = Desktop("azione=eliminaicona&tabselezionato=" & Tab & "&chiave=0")
            Assert.Contains("Applicazione estesa", H)
            Assert.Contains("&azione=aggiungiicona&container1=C1&container2=C2&programma=" & App & "&tabselezionato=" & Tab, H)
        Finally
            Sql("DELETE FROM an_app_desc WHERE PROGRAMMA=?", App & "X")
        End Try
    End Sub

    <Fact>
    Public Sub AnotherUsersTabIsNeitherChangedNorEmptied()
        ' Altra is owned by "x" & U, not by the test user. K is a free icon key placed on Altra.
        Dim Altra = Tab + 2000, K = CInt(Sql("SELECT COALESCE(MAX(CHIAVE),0)+1 FROM pw_dashboard_icon"))
        Sql("INSERT INTO pw_dashboard_tab (CHIAVE,DESCRIZIONE,ORDINE,UTENTE,GRUPPO,COLONNE,RIGHE,DITTA) VALUES (?,'Altrui',0,?,'AMMINISTRAZIONE',6,3,'01')", Altra, "x" & U)
        Try
            Sql("INSERT INTO pw_dashboard_icon (CHIAVE,ORDINE,CHIAVETAB,PROGRAMMA,DITTA) VALUES (?,0,?,?,'01')", K, Altra, App)
            Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,PAGINAAPPLICAZIONE,DITTA) VALUES (?,'0,0','1,1','link',?,'3','01')", Altra, App)
            Desktop("azione=modificatab&chiave=" & Altra & "&valore=Mia&colonne=7&righe=5")
            ' The icon key is Altra's, sent under the test user's own tab Tab.
            Desktop("azione=eliminaicona&tabselezionato=" & Tab & "&chiave=" & K)
            Desktop("azione=eliminawidget&tipooggetto=link&applicazione=" & App & "&tabselezionato=" & Altra & "&containerdesktop=CD")
            ' The expected "Altrui/6/3/1/1" is name/columns/rows/icon count/grid count, all as
            ' inserted: the three calls above changed nothing.
            Assert.Equal("Altrui/6/3/1/1", Sql("SELECT CONCAT(DESCRIZIONE,'/',COLONNE,'/',RIGHE,'/',(SELECT COUNT(*) FROM pw_dashboard_icon WHERE CHIAVETAB=t.CHIAVE),'/',(SELECT COUNT(*) FROM pw_dashboard_gri WHERE CHIAVETAB=t.CHIAVE)) FROM pw_dashboard_tab t WHERE CHIAVE=?", Altra))
            Desktop("azione=eliminatab&chiave=" & Altra)
            ' The delete request for another user's tab leaves its row in place.
            Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM pw_dashboard_tab WHERE CHIAVE=?", Altra)))
        Finally
            Sql("DELETE FROM pw_dashboard_tab WHERE CHIAVE=?", Altra)
        End Try
    End Sub

    <Fact>
    Public Sub ChooseApplicationListsAppsAndWidgets()
        Sql("INSERT INTO an_widget (CODICE,DESCRIZIONE,PROGRAMMA,TIPO,PAGINA,DITTA) VALUES (?,'Fatturato mensile',?,'torta','2','')", W, App)
        Dim Q = "azione=scegliapplicazione&tabselezionato=" & Tab & "&containerdesktop=CD&containerwindowaggiungiicona=CW"
        Dim H = Desktop(Q)
        ' The application link is offered with paginaapplicazione=1 and this tab, and a widget tab
        ' is linked through argomentotab=widget.
        Assert.Contains("azione=salvaapplicazione&tipooggetto=link&applicazione=" & App & "&paginaapplicazione=1&container1=C1&container2=C2&tabselezionato=" & Tab, H)
        Assert.Contains("Applicazione di prova", H)
        Assert.Contains("&argomentotab=widget&azione=scegliapplicazione", H)
        H = Desktop(Q & "&argomentotab=widget")
        Assert.Contains("azione=salvaapplicazione&tipooggetto=widget&widget=" & W & "&", H)
        Assert.Contains("Fatturato mensile", H)
        ' a generic widget (no program) already on the tab is not offered again
        Sql("UPDATE an_widget SET PROGRAMMA='' WHERE CODICE=?", W)
        ' W becomes generic (empty program) and is placed on the tab, so the widget list must stop
        ' offering it.
        Sql("INSERT INTO pw_dashboard_gri (CHIAVETAB,COORDINATA,DIMENSIONE,TIPOOGGETTO,OGGETTO,KWIDGET,DITTA) VALUES (?,'0,0','2,2','widget',?,1,'01')", Tab, W)
        Assert.DoesNotContain("tipooggetto=widget&widget=" & W & "&", Desktop(Q & "&argomentotab=widget"))
    End Sub

    <Fact>
    Public Sub SaveApplicationPlacesItOnTheGrid()
        ' Saving the chosen application answers with a reload of the desktop in edit mode for the
        ' same tab and container.
        Dim H = Desktop("azione=salvaapplicazione&tipooggetto=link&applicazione=" & App & "&paginaapplicazione=1&tabselezionato=" & Tab & "&containerdesktop=CD&containerwindowaggiungiicona=CW")
        Assert.Contains("AjaxExecute('app=pwnetdesktop&azione=mostradesktop&modalitadesktop=modifica&container1=C1&container2=C2&tabselezionato=" & Tab & "&containerdesktop=CD", H)
        ' The cells are chosen from start 0,1 to end 1,1.
        H = Desktop("azione=salvadesktop&modalitadesktop=modifica&tipooggetto=link&applicazione=" & App & "&paginaapplicazione=1&tabselezionato=" & Tab & "&partenzaselezionata=0,1&fineselezionata=1,1&containerdesktop=CD")
        ' The expected rows, ordered by ID as coordinate:size, are 0,1 with size 2,1 and then 1,1
        ' with an empty size.
        Assert.Equal("0,1:2,1;1,1:", Sql("SELECT GROUP_CONCAT(CONCAT(COORDINATA,':',DIMENSIONE) ORDER BY ID SEPARATOR ';') FROM pw_dashboard_gri WHERE CHIAVETAB=? AND OGGETTO=? AND TIPOOGGETTO='link'", Tab, App))
        Assert.Contains("&azione=eliminawidget", H)
        Assert.Contains("class=""Griglia""", H)
    End Sub

    <Fact>
    Public Sub RemoveWidgetDeletesItAndItsConfiguration()
        ' 90001 ties the grid row to the pw_widget_conf row below. eliminawidget gets the same
        ' kwidget, so both must go.
        Widget("0,0", 90001)
        Sql("INSERT INTO pw_widget_conf (KWIDGET,KDETT,DITTA,GRUPPO,UTENTE,CODWIDGET,TIPO) VALUES (90001,1,'01','AMMINISTRAZIONE',?,?,0)", U, W)
        Dim H = Desktop("azione=eliminawidget&tipooggetto=widget&widget=" & W & "&kwidget=90001&tabselezionato=" & Tab & "&containerdesktop=CD")
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM pw_dashboard_gri WHERE CHIAVETAB=?", Tab)))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM pw_widget_conf WHERE UTENTE=?", U)))
        ' The redrawn desktop no longer requests the widget, but still shows the tab.
        Assert.DoesNotContain("codwidget=" & W, H)
        Assert.Contains("Vendite", H)
    End Sub

    <Fact>
    Public Sub NotificationInfoWindowShowsIt()
        Dim K = Notifica("Fattura scaduta", Now)
        ' provenienza=windowinfo opens the info window. The markup must hold the title, the text,
        ' the mark-as-read button and the postpone section with its day field.
        Dim H = Desktop("azione=infonotifica&provenienza=windowinfo&combochiaveprog=" & K)
        Assert.Contains("windowinfonotifica", H)
        Assert.Contains("Fattura scaduta", H) : Assert.Contains("Testo di Fattura scaduta", H)
        Assert.Contains("id=""Desktop_ButtonSegnaComeLetto""", H)
        Assert.Contains("&azione=segnacomeletto&combochiaveprog=" & K, H)
        Assert.Contains("id=""Desktop_TableSezRimanda""", H)
        Assert.True(H.Contains("id=""Desktop_DataRimando_Giorno"""), H & Log())
        Assert.Contains("&azione=rimanda", H)
    End Sub

    <Fact>
    Public Sub NotificationTitleShowsAsText()
        ' A title with "<" is checked raw through Schermo, not Desktop, so each of the three views
        ' must show it HTML-encoded as &lt;.
        Dim K = Notifica("Prezzo < 10", Now)
        Dim L = Login()
        L.Utente = U
        For Each Q In {"azione=bloccoricerca", "azione=viewallnotifications", "azione=infonotifica&provenienza=windowinfo&combochiaveprog=" & K}
            Dim H = Schermo(New Scrivania With {.Accesso = L}, "app=pwnetdesktop&container1=C1&container2=C2&" & Q)
            Assert.True(H.Contains("Prezzo &lt; 10"), Q & ": " & H)
        Next
    End Sub

    <Fact>
    Public Sub MarkAsReadSetsLetto()
        Dim K = Notifica("Da leggere", Now)
        ' windowprovenienza=windowallnotifications makes the answer refresh both the search block
        ' in C1 and the view-all list.
        Dim H = Desktop("azione=segnacomeletto&combochiaveprog=" & K & "&windowprovenienza=windowallnotifications")
        ' K.Split("-"c)(0) turns "key-DESKTEST" back into the numeric key, e.g. "4-DESKTEST" gives
        ' "4".
        Assert.Equal(1, CInt(Sql("SELECT LETTO FROM pw_notifiche WHERE CHIAVE=? AND PROGRAMMAORIGINE='DESKTEST'", K.Split("-"c)(0))))
        Assert.Contains("&azione=bloccoricerca&cercanotifica=','C1','POST');", H)
        Assert.Contains("&azione=viewallnotifications", H)
    End Sub

    <Fact>
    Public Sub PostponeMovesTheNotification()
        Dim K = Notifica("Da rimandare", Now)
        Dim Domani = Date.Today.AddDays(1)
        ' The date is sent as yyyyMMdd with hour 9 and minute 5, so the stored time must be
        ' tomorrow at 09:05 and the notification stay unread.
        Dim H = Desktop("azione=rimanda&combochiaveprog=" & K & "&datarimando=" & Domani.ToString("yyyyMMdd") & "&orarimando=9&minutirimando=5")
        Assert.Equal(Domani.AddHours(9).AddMinutes(5), CDate(Sql("SELECT DATAORANOTIFICA FROM pw_notifiche WHERE CHIAVE=? AND PROGRAMMAORIGINE='DESKTEST'", K.Split("-"c)(0))))
        Assert.Equal(0, CInt(Sql("SELECT LETTO FROM pw_notifiche WHERE CHIAVE=? AND PROGRAMMAORIGINE='DESKTEST'", K.Split("-"c)(0))))
        Assert.Contains("&azione=bloccoricerca", H)
    End Sub

    <Fact>
    Public Sub ViewAllListsThePendingNotifications()
        ' One notification is two days past and one three days ahead. Both must appear in the
        ' list, keyed by their combined key.
        Dim K1 = Notifica("Prima notifica", Now.AddDays(-2)), K2 = Notifica("Seconda notifica", Now.AddDays(3))
        Dim H = Desktop("azione=viewallnotifications")
        Assert.Contains("windowallnotifications", H)
        Assert.Contains("notifica=""" & K1 & """", H) : Assert.Contains("notifica=""" & K2 & """", H)
        Assert.Contains("Seconda notifica", H)
        ' The filter "Seconda" matches only the second title, so K1 drops out and K2 stays.
        H = Desktop("azione=viewallnotifications&cercanotificaview=Seconda")
        Assert.DoesNotContain("notifica=""" & K1 & """", H) : Assert.Contains("notifica=""" & K2 & """", H)
    End Sub
End Class
