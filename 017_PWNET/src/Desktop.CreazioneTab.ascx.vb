' Builds the top area of a desktop user control: a welcome banner with the company logo or a
' default icon, a row of dashboard tabs read from the database for the current company, group and
' user, and a caption of buttons that depends on the desktop mode and on which application or
' widget is chosen. Each tab and button carries an onclick that posts an AjaxExecute request with
' the container ids, the selected tab and any selection state, so the next request rebuilds this
' area in the new state. CreazioneTab drives the rest: while reading tabs it fills TabSelezionato,
' then uses that value to pick buttons, and finally calls CreaHeaderBenvenuto to put the banner
' above the tabs. The three builders log any exception against the user and return Nothing instead
' of throwing.
Imports System.Data.Odbc
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports TelnoVan.TelnoVan

Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Read by CreazioneTab to choose the caption buttons; a value other than empty or "modifica"
    ''' gives no tab-management button and no desktop buttons at all.
    ''' </summary>
    Private ModalitaDesktop As String 'vuota=normale;modifica=gestione widget
#Region "   Metodi"

    ''' <summary>
    ''' Convert.ToString turns Nothing or DBNull into an empty string, then the value is escaped for
    ''' use inside a single-quoted JavaScript literal; every request or database value spliced into
    ''' an onclick goes through here, so a quote in a value cannot end the AjaxExecute argument
    ''' early.
    ''' </summary>
    Private Function CodificaJs(ByVal Valore As Object) As String
        Return HttpUtility.JavaScriptStringEncode(Convert.ToString(Valore))
    End Function

    ''' <summary>
    ''' Wraps a single icon for a fixed application in a div; the icon title is the key itself
    ''' unless the application's dictionary supplies a translation.
    ''' </summary>
    Private Function CreazioneDesktopTabJalvevio() As System.Web.UI.HtmlControls.HtmlGenericControl
        Try
            Dim DivTab As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
            Dim Url, Applicazione As String
            Url = Utility.CreaScriptCambioTab("Default.aspx?app=GestionePegasoweb", "")
            Applicazione = "Console"
            If Applicazione.Trim = "" Then Applicazione = "PWNET"
            Dim Titolo As String = "GestionePegasoweb"
            Dim Language As New Dictionary(Of String, String)
            ' The dictionary is loaded for the login language from the application's Dictionary
            ' folder; if it comes back Nothing or lacks the key, Titolo keeps the untranslated
            ' key.
            Language = Utility.GetDictionary(Login.Lingua, Page.Server.MapPath("Applications\GestionePegasoweb\Dictionary"), "title")
            If Not Language Is Nothing Then
                If Language.ContainsKey(Titolo) Then Titolo = Language(Titolo)
            End If
            Dim Work As New ControlliGrafici.Icon(Login, Titolo, Url, Applicazione)
            DivTab.Controls.Add(Work)
            Return DivTab
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a two-row table: the first cell spans both rows and holds the logo or default icon,
    ''' the first row adds the welcome text and the second row the customize text; a sizing script
    ''' is also added to the control.
    ''' </summary>
    Private Function CreaHeaderBenvenuto() As Table
        Try
            Dim HeaderBenvenuto As New Table
            HeaderBenvenuto.ID = "HeaderBenvenuto"
            HeaderBenvenuto.CellPadding = 0
            HeaderBenvenuto.CellSpacing = 0
            HeaderBenvenuto.CssClass = "WhiteTable"
            Dim Riga As New TableRow
            Dim Cella As New TableCell
            Cella.CssClass = "CellaBordataInferiore"
            Cella.Width = Unit.Pixel(70)
            Cella.RowSpan = 2
            ' The logo file name comes from the LOGO column of the company record; appending an
            ' empty string turns a Nothing result into an empty string.
            Dim LogoAzienda As String = Me.Utility.GetCodeValue(Login.DBString, "an_aziende", Me.Login.Azienda, "CODICE", "LOGO", False, Nothing, "") & ""

            ' The logo is used only when a name is set and the file exists under the root path;
            ' otherwise the default icon div is shown.
            If String.Concat(LogoAzienda, "").Trim <> "" AndAlso File.Exists(Login.RootPath + "\" + LogoAzienda) Then
                Dim FilePath As String = Login.RootPath + "\" + LogoAzienda
                Dim UrlLogo As String
                ' The image is served through Fileviewer.aspx, with the full server path passed
                ' through Utility.CryptData before it goes into the query string.
                UrlLogo = "~\" & "Fileviewer.aspx?file=" & Me.Utility.CryptData(Login.RootPath + "\" + LogoAzienda) & "&mime=png&contenttype=image"

                ' The logo must fit a box 90 pixels wide and 40 pixels high.
                Dim MaxSize As Integer = 90
                Dim Altezza As Integer = 40
                Dim logo As System.Drawing.Image = System.Drawing.Image.FromFile(FilePath)
                Dim AltezzaImg As Integer
                Dim LarghezzaImg As Integer
                Dim AltezzaOK As Boolean = False
                Dim RapportoLogo As Double = 1

                ' The scale factor is the larger overflow of the two sides, so the aspect ratio is
                ' kept and the image is never enlarged. Example: 180x40 gives 2 and 1, factor 2,
                ' shown as 90x20; 60x80 gives 0.67 and 2, factor 2, shown as 30x40; 50x30 fits and
                ' keeps factor 1.
                If logo.Width <= MaxSize AndAlso logo.Height <= Altezza Then
                    RapportoLogo = 1
                Else
                    If (logo.Width / MaxSize) >= (logo.Height / Altezza) Then
                        RapportoLogo = logo.Width / MaxSize
                    Else
                        'altezza maggiore a MaxSize
                        RapportoLogo = logo.Height / Altezza
                    End If
                End If

                ' Assigning the Double quotient to an Integer rounds it: 100x45 has factor 1.125
                ' and becomes 89x40.
                LarghezzaImg = logo.Width / RapportoLogo
                AltezzaImg = logo.Height / RapportoLogo

                ' The image is loaded only to read its size; disposing it here releases the file
                ' lock that Image.FromFile holds before the page serves the file.
                logo.Dispose()
                Dim imgPath As New Image
                imgPath.ImageUrl = UrlLogo
                imgPath.Height = Unit.Pixel(AltezzaImg)
                imgPath.Width = Unit.Pixel(LarghezzaImg)
                Cella.Controls.Add(imgPath)
                ' The cell is the image width plus 20 pixels of padding, replacing the default 70.
                Cella.Width = Unit.Pixel(LarghezzaImg + 20)
                Cella.HorizontalAlign = HorizontalAlign.Center
                Cella.VerticalAlign = VerticalAlign.Middle
            Else
                'PEGASOWEB
                Dim Icona As New System.Web.UI.HtmlControls.HtmlGenericControl("DIV")
                Icona.Attributes.Add("Class", "IconDiv PEGASO")
                Cella.Controls.Add(Icona)
            End If

            Riga.Cells.Add(Cella)


            Cella = New TableCell
            Cella.Height = Unit.Pixel(27)
            Cella.CssClass = "BoldBlueCell"
            ' The welcome label falls back to its own key when the language dictionary lacks it;
            ' the user description is then appended after two spaces.
            If LanguagePWNET.ContainsKey("benvenuto") Then
                Cella.Text = LanguagePWNET("benvenuto")
            Else
                Cella.Text = "benvenuto"
            End If
            Cella.Text += "  " & Login.DescrizioneUtente
            Riga.Cells.Add(Cella)
            HeaderBenvenuto.Rows.Add(Riga)


            Riga = New TableRow
            Riga.CssClass = "RigaBordataInferiore"
            Cella = New TableCell
            Cella.CssClass = "BlueCell"
            ' The user jalvevio gets an empty cell instead of the text. The cell is still added, so
            ' the row keeps its shape.
            If Me.Login.Utente.ToLower <> "jalvevio" Then
                If LanguagePWNET.ContainsKey("personalizzaildesktop") Then
                    Cella.Text = LanguagePWNET("personalizzaildesktop")
                Else
                    Cella.Text = "personalizzaildesktop"
                End If
            End If
            Riga.Cells.Add(Cella)
            HeaderBenvenuto.Rows.Add(Riga)

            ' The script locates the banner by joining the control's ClientID, an underscore and
            ' the table ID; if the rendered client id were built differently, the script would
            ' find no element and the height would not be set.
            Dim js1 As New System.Web.UI.HtmlControls.HtmlGenericControl("SCRIPT")


            ' Sets the banner height to 54 pixels when GetBrowser returns "FF" and to 56 pixels
            ' otherwise; GetBrowser and the $ helper with setStyle must already exist on the
            ' client page.
            js1.InnerHtml = "if (GetBrowser()=='NN'){$('" & Me.ClientID & "_" & HeaderBenvenuto.ID & "').setStyle({height: " & 56 & " + 'px'});}" & _
            "else{if (GetBrowser()=='FF'){$('" & Me.ClientID & "_" & HeaderBenvenuto.ID & "').setStyle({height: " & 54 & " + 'px'});}" & _
            "else{$('" & Me.ClientID & "_" & HeaderBenvenuto.ID & "').setStyle({height: " & 56 & " + 'px'});};}"

            ' The script is added to this user control, not to the returned table, so it renders
            ' wherever the banner is placed; each call adds one more script block.
            Me.Controls.Add(js1)

            Return HeaderBenvenuto

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' DB must be an open connection; it is only used, never reassigned. On success the result is a
    ''' full-width table whose first row holds the banner and second row holds the tab strip with
    ''' the button caption.
    ''' </summary>
    Private Function CreazioneTab(ByRef DB As OdbcConnection) As Table
        Try
            Dim Tab As New ControlliGrafici.Tabs(Login)
            ' ODBC binds "?" placeholders by position and ignores parameter names, so the three
            ' AddWithValue calls must stay in the order DITTA, GRUPPO, UTENTE.
            Dim strSQL As String = "SELECT CHIAVE,DESCRIZIONE,ORDINE FROM pw_dashboard_tab WHERE DITTA=? AND GRUPPO=? AND UTENTE=? ORDER BY ORDINE"
            strSQL = strSQL & ";"
            Dim cmd As New OdbcCommand(strSQL, DB)
            cmd.Parameters.AddWithValue("@DITTA", Login.Azienda)
            cmd.Parameters.AddWithValue("@GRUPPO", Me.Login.Gruppo)
            cmd.Parameters.AddWithValue("@UTENTE", Me.Login.Utente)
            Dim reader As OdbcDataReader = cmd.ExecuteReader
            Dim Numero As Integer = 0
            While reader.Read
                ' Each tab posts the showdashboard action with its own key to the container named
                ' by the container1 request value; GeneraUrl receives the partial string before
                ' the action and tab parameters are appended.
                Dim Onclick As String = "AjaxExecute('app=pwnetdesktop"
                GeneraUrl(Onclick)
                Onclick += "&azione=showdashboard"
                Onclick += "&tabselezionato=" & CodificaJs(reader("CHIAVE"))
                Onclick += "','" & CodificaJs(Request("container1")) & "','POST');"
                ' A tab is active when its key matches TabSelezionato. With keys A and B and no
                ' selection, A becomes active and TabSelezionato becomes "A", so the buttons below
                ' use it. If the requested key is not among the rows, no tab is active and
                ' TabSelezionato keeps that key. A null DESCRIZIONE makes CStr throw, and the
                ' whole method then returns Nothing.
                If TabSelezionato = reader("CHIAVE").ToString Then
                    Tab.Add(Onclick, HttpUtility.HtmlEncode(CStr(reader("DESCRIZIONE"))), True, "", "")
                Else
                    If TabSelezionato = "" AndAlso Numero = 0 Then
                        Tab.Add(Onclick, HttpUtility.HtmlEncode(CStr(reader("DESCRIZIONE"))), True, "", "")
                        TabSelezionato = reader("CHIAVE").ToString
                    Else
                        Tab.Add(Onclick, HttpUtility.HtmlEncode(CStr(reader("DESCRIZIONE"))), False, "", "")
                    End If
                End If
                ' Numero counts rows read, so only the first row can become the default selection.
                Numero += 1
            End While
            reader.Close()
            Dim Table As New Table
            Table.CellSpacing = 0
            Table.CellPadding = 0
            Dim Riga As New TableRow
            Dim cella As New TableCell
            Dim Titolo As String = ""

            ' In normal mode a tab-management button opens its window in the container named by
            ' container2.
            If ModalitaDesktop = "" Then
                Dim ButtonTabManage As New System.Web.UI.HtmlControls.HtmlInputButton
                ButtonTabManage.Attributes.Add("class", "ButtonManageTab")

                Dim Onclick As String = "AjaxExecute('app=pwnetdesktop&azione=windowgestionetab&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "','" & CodificaJs(Request("container2")) & "','POST');"
                If LanguagePWNET.ContainsKey("gestionetab") Then
                    Titolo = LanguagePWNET("gestionetab")
                Else
                    Titolo = "gestionetab"
                End If
                ButtonTabManage.Attributes.Add("title", Titolo)
                ButtonTabManage.Attributes.Add("onclick", Onclick)
                cella.Controls.Add(ButtonTabManage)
            End If


            ' Desktop buttons need a selected tab; when no rows were read and none was requested,
            ' only the tab-management button can appear.
            If TabSelezionato <> "" Then

                ' In normal mode the button reloads the desktop with modalitadesktop=modifica,
                ' switching it to widget management.
                If ModalitaDesktop = "" Then
                    Dim ButtonDeskManage As New System.Web.UI.HtmlControls.HtmlInputButton
                    ButtonDeskManage.Attributes.Add("class", "ButtonModifyDesktop")

                    Dim Onclick As String = "AjaxExecute('app=pwnetdesktop&azione=mostradesktop&modalitadesktop=modifica&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "&tabselezionato=" & CodificaJs(TabSelezionato) & "&containerdesktop=" & CodificaJs(ContainerDesktop) & "&containerwindowaggiungiicona=" & CodificaJs(ContainerWindowAggiungiIcona) & "','" + CodificaJs(ContainerDesktop) + "','POST');"
                    If LanguagePWNET.ContainsKey("gestionewidget") Then
                        Titolo = LanguagePWNET("gestionewidget")
                    Else
                        Titolo = "gestionewidget"
                    End If
                    ButtonDeskManage.Attributes.Add("title", Titolo)
                    ButtonDeskManage.Attributes.Add("onclick", Onclick)
                    cella.Controls.Add(ButtonDeskManage)
                Else
                    ' In edit mode with nothing chosen, two buttons appear: add widget, whose
                    ' response goes to the add-icon window container, and a return button.
                    If ModalitaDesktop = "modifica" AndAlso Applicazione = "" AndAlso Widget = "" Then

                        Dim ButtonDeskManage As New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonDeskManage.Attributes.Add("class", "ButtonAddWidget")

                        Dim Onclick As String = "AjaxExecute('app=pwnetdesktop&azione=scegliapplicazione&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "&tabselezionato=" & CodificaJs(TabSelezionato) & "&containerdesktop=" + CodificaJs(ContainerDesktop) + "&containerwindowaggiungiicona=" & CodificaJs(ContainerWindowAggiungiIcona) & "','" & CodificaJs(ContainerWindowAggiungiIcona) & "','POST');"
                        If LanguagePWNET.ContainsKey("aggiungiwidget") Then
                            Titolo = LanguagePWNET("aggiungiwidget")
                        Else
                            Titolo = "aggiungiwidget"
                        End If
                        ButtonDeskManage.Attributes.Add("title", Titolo)
                        ButtonDeskManage.Attributes.Add("onclick", Onclick)
                        cella.Controls.Add(ButtonDeskManage)

                        ButtonDeskManage = New System.Web.UI.HtmlControls.HtmlInputButton
                        ButtonDeskManage.Attributes.Add("class", "ButtonConfirmDesktop")

                        ' Leaving out modalitadesktop makes the reloaded desktop come back in
                        ' normal mode.
                        Onclick = "AjaxExecute('app=pwnetdesktop&azione=mostradesktop&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "&tabselezionato=" & CodificaJs(TabSelezionato) & "&containerdesktop=" + CodificaJs(ContainerDesktop) + "&containerwindowaggiungiicona=" & CodificaJs(ContainerWindowAggiungiIcona) & "','" + CodificaJs(ContainerDesktop) + "','POST');"
                        If LanguagePWNET.ContainsKey("tornamodalitanormale") Then
                            Titolo = LanguagePWNET("tornamodalitanormale")
                        Else
                            Titolo = "tornamodalitanormale"
                        End If
                        ButtonDeskManage.Attributes.Add("title", Titolo)
                        ButtonDeskManage.Attributes.Add("onclick", Onclick)
                        cella.Controls.Add(ButtonDeskManage)
                    Else
                        ' In edit mode with an application or widget chosen, the first button
                        ' sends the current choice back to mostradesktop without the mode flag.
                        If ModalitaDesktop = "modifica" AndAlso (Applicazione <> "" OrElse Widget <> "") Then

                            Dim ButtonDeskManage As New System.Web.UI.HtmlControls.HtmlInputButton
                            ButtonDeskManage.Attributes.Add("class", "ButtonDeleteDesktop")

                            Dim Onclick As String = "AjaxExecute('app=pwnetdesktop&azione=mostradesktop"
                            Onclick = Onclick & "&applicazione=" & CodificaJs(Applicazione)
                            Onclick = Onclick & "&tipooggetto=" & CodificaJs(TipoOggetto)
                            Onclick = Onclick & "&widget=" & CodificaJs(Widget)
                            Onclick = Onclick & "&paginaapplicazione=" & CodificaJs(PaginaApplicazione)
                            Onclick = Onclick & "&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "&tabselezionato=" & CodificaJs(TabSelezionato) & "&containerdesktop=" + CodificaJs(ContainerDesktop) + "&containerwindowaggiungiicona=" & CodificaJs(ContainerWindowAggiungiIcona) & "','" + CodificaJs(ContainerDesktop) + "','POST');"
                            If LanguagePWNET.ContainsKey("tornamodalitanormale") Then
                                Titolo = LanguagePWNET("tornamodalitanormale")
                            Else
                                Titolo = "tornamodalitanormale"
                            End If
                            ButtonDeskManage.Attributes.Add("title", Titolo)
                            ButtonDeskManage.Attributes.Add("onclick", Onclick)
                            cella.Controls.Add(ButtonDeskManage)

                            ' The confirm button appears only when both the start and end
                            ' selections are set; it posts salvadesktop with all the selection
                            ' state and keeps edit mode.
                            If PartenzaSelezionata <> "" AndAlso FineSelezionata <> "" Then
                                ButtonDeskManage = New System.Web.UI.HtmlControls.HtmlInputButton
                                ButtonDeskManage.Attributes.Add("class", "ButtonConfirmDesktop")

                                Onclick = "AjaxExecute('app=pwnetdesktop&azione=salvadesktop&modalitadesktop=modifica"
                                Onclick = Onclick & "&container1=" & CodificaJs(Request("container1")) & "&container2=" & CodificaJs(Request("container2")) & "&tabselezionato=" & CodificaJs(TabSelezionato)
                                Onclick = Onclick & "&fineselezionata=" & CodificaJs(FineSelezionata)
                                Onclick = Onclick & "&partenzaselezionata=" & CodificaJs(PartenzaSelezionata)
                                Onclick = Onclick & "&containerwindowaggiungiicona=" & CodificaJs(ContainerWindowAggiungiIcona)
                                Onclick = Onclick & "&applicazione=" & CodificaJs(Applicazione)
                                Onclick = Onclick & "&paginaapplicazione=" & CodificaJs(PaginaApplicazione)
                                Onclick = Onclick & "&widget=" & CodificaJs(Widget)
                                Onclick = Onclick & "&tipooggetto=" & CodificaJs(TipoOggetto)
                                Onclick = Onclick & "&containerdesktop=" + CodificaJs(ContainerDesktop) + "','" + CodificaJs(ContainerDesktop) + "','POST');"
                                ButtonDeskManage.Attributes.Add("onclick", Onclick)
                                If LanguagePWNET.ContainsKey("confermadesktop") Then
                                    Titolo = LanguagePWNET("confermadesktop")
                                Else
                                    Titolo = "confermadesktop"
                                End If
                                ButtonDeskManage.Attributes.Add("title", Titolo)
                                cella.Controls.Add(ButtonDeskManage)
                            End If
                        End If
                    End If

                End If


            End If
            ' All buttons share this single cell, so they render side by side in the caption.
            Riga.Cells.Add(cella)
            Table.Rows.Add(Riga)


            ' The button table becomes the caption of the Tabs control.
            Tab.Caption = Table
            ' Assigning to the function name sets the return value; on success execution falls
            ' through to End Function and this table is returned.
            CreazioneTab = New Table
            CreazioneTab.CellPadding = 0
            CreazioneTab.CellSpacing = 0
            CreazioneTab.Width = Unit.Percentage(100)
            Dim RigaHead As New TableRow
            Dim TabHead As New TableCell
            ' If the banner fails and comes back Nothing, the first row keeps an empty cell, so
            ' the tabs stay in the second row.
            Dim HeaderBenvenuto As Table = CreaHeaderBenvenuto()
            If Not HeaderBenvenuto Is Nothing Then TabHead.Controls.Add(HeaderBenvenuto)
            RigaHead.Cells.Add(TabHead)
            CreazioneTab.Rows.Add(RigaHead)
            RigaHead = New TableRow
            TabHead = New TableCell
            TabHead.Controls.Add(Tab)
            RigaHead.Cells.Add(TabHead)
            CreazioneTab.Rows.Add(RigaHead)
        Catch ex As Exception
            ' Any failure, including a database error, is logged and Nothing is returned, so the
            ' caller must handle a missing table.
            Utility.LogRecord(ex, Login.Utente)
            Return Nothing
        End Try
    End Function


#End Region

End Class
