' Builds the right-hand column of the desktop: a search box for applications, one collapsible
' block per application topic, and then the notification panel from CentroNotifiche. ColonnaDestra
' opens the system and company ODBC connections, uses the system one for topics and lookups,
' passes the company one to CentroNotifiche and closes both. ColonnaDestra_BloccoApplicazioni
' renders one topic block. It receives the comma-joined codes of all topics, so clicking one
' header can show its own body and hide every other. A search posts back to container1 and renders
' this column again with the valore request value filled in.
Imports System.Data.Odbc
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Net.Mail
Imports TelnoVan.TelnoVan
Imports System.Web
Imports System.Collections.Generic
Imports ControlliGrafici

Partial Public Class Desktop
    Inherits System.Web.UI.UserControl

    ''' <summary>
    ''' Controls are added in display order: search header, search row, optional results, topic
    ''' blocks, notifications. Both connections are closed on success and again in Finally whenever
    ''' their state is not Closed, so an exception after opening does not leave them open.
    ''' </summary>
    Private Sub ColonnaDestra()
        Dim DBsys As OdbcConnection = New OdbcConnection
        Dim DBazienda As OdbcConnection = New OdbcConnection
        Try
            ' Login supplies both connection strings: DBString for the system database and
            ' DBAziendaString for the company database.
            DBsys.ConnectionString = Login.DBString
            DBsys.Open()

            DBazienda.ConnectionString = Login.DBAziendaString
            DBazienda.Open()

            Dim myTable As New Table
            myTable.CellSpacing = 0
            myTable.CellPadding = 0
            myTable.CssClass = "BloccoApplicazioni"
            myTable.Width = Unit.Percentage(100)

            Dim myRow As New TableRow
            Dim myCell As TableCell = New TableHeaderCell
            myCell.CssClass = "HeaderTitle Header"
            myCell.ColumnSpan = 2
            myCell.Style.Item("border-top-width") = "0px !important"
            ' Caption lookup falls back to the key itself when no translation exists.
            If LanguagePWNET.ContainsKey("cerca") = True Then
                myCell.Text = LanguagePWNET.Item("cerca")
            Else
                myCell.Text = "cerca"
            End If

            myRow.Cells.Add(myCell)
            myTable.Rows.Add(myRow)

            Me.Controls.Add(myTable)

            Dim RicercaTable = New Table
            RicercaTable.CellPadding = 0
            RicercaTable.CellSpacing = 0

            Dim RicercaRow As New TableRow
            myCell = New TableCell
            myCell.CssClass = "BordoBottom27"
            myCell.Width = Unit.Percentage(95)

            Dim txt As New TextBox
            txt.ID = "Ricerca"
            ' Concatenating "" turns a missing valore into "", and a non-empty value both refills
            ' the box and produces the result list below.
            If Request.Item("valore") & "" <> "" Then
                txt.Text = Request.Item("valore")
            End If
            txt.Width = Unit.Percentage(98)
            txt.CssClass = "InputWhite"
            myCell.Controls.Add(txt)
            RicercaRow.Cells.Add(myCell)

            Dim ActionKeyboard As New KeyboardManager.KeyboardButtonsListAction
            ' The Enter key is mapped to the search button's client ID, so pressing Enter runs the
            ' same search as clicking it.
            ActionKeyboard.EnterKey = Me.ClientID & "_ButtonRicerca"
            Dim KeyboardManagerObjectRicerca As New KeyboardManager(Login, ActionKeyboard, "windowmodificadescrizione")
            Me.Controls.Add(KeyboardManagerObjectRicerca)

            myCell = New TableCell
            myCell.CssClass = "BordoBottom27"
            Dim img As New HtmlInputButton
            img.ID = "ButtonRicerca"
            img.Attributes.Add("class", "ButtonSearch")
            Dim Actiononclick As String
            Actiononclick = "AjaxExecute('app=pwnetdesktop"
            Actiononclick += "&container1=" & HttpUtility.JavaScriptStringEncode(Request.Item("container1") & "")
            Actiononclick += "&container2=" & HttpUtility.JavaScriptStringEncode(Request.Item("container2") & "")
            Actiononclick += "&azione=bloccoricerca"
            ' The typed text is read from the Ricerca box at click time and spliced into the
            ' posted query string as valore.
            Actiononclick += "&valore='+ $('" & Me.ClientID & "_" & txt.ID & "').value +'"
            Actiononclick += "','" & HttpUtility.JavaScriptStringEncode(Request.Item("container1") & "") & "','POST');"
            img.Attributes.Add("onclick", Actiononclick)
            myCell.Controls.Add(img)
            RicercaRow.Cells.Add(myCell)
            RicercaTable.Rows.Add(RicercaRow)
            Me.Controls.Add(RicercaTable)
            If Request.Item("valore") & "" <> "" Then
                ' Results go in a ScrollTable with the fixed ID ContainerScrollRicerca, which the
                ' topic headers hide when clicked during a search.
                Dim RicercaContainer = New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, "ContainerScrollRicerca", 300, True, 0)

                Me.Controls.Add(RicercaContainer)
                Dim ElencoApplicazioni As New Table
                ElencoApplicazioni.CssClass = "ElencoApplicazioniDashBoard"
                ElencoApplicazioni.CellSpacing = 0
                ElencoApplicazioni.CellSpacing = 0
                Dim CountTry As Integer = 0
                ' Matching is a case-insensitive substring test on the untranslated Descrizione,
                ' while the row shows the translated title, so a search for ord matches a raw
                ' description Ordini.
                Dim ApplicazioniUtenti As ArrayList = Utility.GetApplication(Nothing, TelnoVan.TelnoVan.filtraMobile.mostraNononMobile)
                For Each a In ApplicazioniUtenti
                    Dim CurrentApp As TelnoVan.TelnoVan.ModuloApplicazione = a
                    If CurrentApp.Descrizione.ToLower.IndexOf(Request.Item("valore").ToLower) <> -1 Then

                        Dim AzioneClick As String = ""
                        ' Older applications open in a window named PWNETOLD, with the current
                        ' login's company group, company, group and user and the application URL
                        ' encrypted by Utility.CryptData. Reusing the window name loads repeated
                        ' clicks into the same window.
                        If CurrentApp.Vecchia Then
                            Dim VariabliliGet As String
                            VariabliliGet = "?bypassalogin=true"
                            VariabliliGet += "&gruppoaziendaereditato=" & Login.GruppoAzienda
                            VariabliliGet += "&aziendaereditata=" & Login.Azienda
                            VariabliliGet += "&gruppoereditato=" & Login.Gruppo
                            VariabliliGet += "&utenteereditato=" & Login.Utente
                            VariabliliGet += "&applicazionedaaprire=" & Utility.CryptData(CurrentApp.Url)
                            AzioneClick = "window.open('" & Login.IndirizzoVecchiaPWNET & VariabliliGet & "','PWNETOLD');"
                        Else
                            ' For mobile apps the default.aspx? prefix, in either capitalisation,
                            ' is removed and the rest follows mobile/?bypasa=true&, so
                            ' default.aspx?app=x becomes mobile/?bypasa=true&app=x.
                            If CurrentApp.Mobile Then
                                Dim CodUtent As String = Utility.GetCodeValue(DBsys, "an_utenti", Login.Utente, "CODICE", "UTENTE", False, Nothing, "") & ""
                                AzioneClick = Utility.CreaScriptCambioTab("mobile/?bypasa=true&" & CurrentApp.Url.Replace("default.aspx?", "").Replace("Default.aspx?", ""), "")
                            Else
                                AzioneClick = Utility.CreaScriptCambioTab(CurrentApp.Url & "", "")
                            End If
                        End If
                        Dim Icona As String = CurrentApp.Icona & ""
                        ' An empty icon falls back to the PWNET icon class.
                        If Icona.Trim = "" Then Icona = "PWNET"

                        Dim DescrizioneApp As String = CurrentApp.Descrizione & ""
                        Dim Dictionary As New Generic.Dictionary(Of String, String)
                        ' The title comes from the application's own Dictionary folder. With no
                        ' dictionary, or no matching key, the raw description is kept.
                        Dictionary = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\" & CurrentApp.Applicazione & "\Dictionary"), "title")
                        If Dictionary Is Nothing = False Then
                            If Dictionary.ContainsKey(DescrizioneApp) = True Then DescrizioneApp = Dictionary.Item(DescrizioneApp)
                        End If

                        Dim RigaApp As New TableRow
                        Dim CellaApp As New TableCell
                        CellaApp.Width = Unit.Percentage(20)
                        Dim imgApp As New HtmlInputButton
                        imgApp.Attributes.Add("class", "IconDivSmall " & Icona)
                        CellaApp.Controls.Add(imgApp)
                        RigaApp.Cells.Add(CellaApp)
                        CellaApp = New TableCell
                        CellaApp.Width = Unit.Percentage(80)
                        CellaApp.Text = DescrizioneApp
                        RigaApp.Cells.Add(CellaApp)
                        RigaApp.Attributes.Add("onclick", AzioneClick)
                        ElencoApplicazioni.Rows.Add(RigaApp)
                        ' Counts matches so that an empty result can be reported below.
                        CountTry += 1
                    End If
                Next
                ' With no match, one row shows the translated "nessunrisultato" caption instead of
                ' an empty list.
                If CountTry = 0 Then
                    Dim RigaApp As New TableRow
                    Dim CellaApp As New TableCell
                    CellaApp.CssClass = "BlueCell"
                    If LanguagePWNET.ContainsKey("nessunrisultato") = True Then
                        CellaApp.Text = LanguagePWNET.Item("nessunrisultato")
                    Else
                        CellaApp.Text = "nessunrisultato"
                    End If
                    RigaApp.Cells.Add(CellaApp)
                    ElencoApplicazioni.Rows.Add(RigaApp)
                End If

                ' The list becomes the container's body after the container was already added to
                ' Controls.
                RicercaContainer.Body = ElencoApplicazioni
            End If
            Dim KeyArgomenti As String = ""

            Dim Argomenti As SortedList
            ' The SortedList maps each topic key to an AgomentAppList carrying its code,
            ' description, CSS class and application list.
            Argomenti = Utility.GetArgumentsList(DBsys)


            ' Collects every topic code in the SortedList's key order, joined by commas.
            For Each s As DictionaryEntry In Argomenti
                KeyArgomenti &= s.Value.codargo & ","
            Next
            ' TrimEnd removes every trailing comma, so codes A and B give A,B. An empty code at
            ' the end also disappears here, and the block builder adds that empty entry back.
            If (KeyArgomenti & "").Trim.EndsWith(",") Then KeyArgomenti = (KeyArgomenti & "").Trim.TrimEnd(",").Trim

            For Each CurrentArgmomento As DictionaryEntry In Argomenti
                Dim key As Integer = CurrentArgmomento.Key
                Dim ObjArgo As AgomentAppList = CurrentArgmomento.Value
                Dim BloccoArgomento As Table = ColonnaDestra_BloccoApplicazioni(DBsys, ObjArgo, KeyArgomenti)
                ' A block that failed returns Nothing and is skipped, while the other topics still
                ' render.
                If BloccoArgomento IsNot Nothing Then Me.Controls.Add(BloccoArgomento)

            Next

            ' Notifications render last, below the topic blocks, on the company connection.
            CentroNotifiche(DBazienda)
            DBsys.Close()
            DBazienda.Close()

        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
        Finally
            ' State 0 is ConnectionState.Closed, so only connections still open are closed again.
            If DBsys.State <> 0 Then DBsys.Close()
            If DBazienda.State <> 0 Then DBazienda.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Returns one topic block: a clickable header and a hidden body row holding a ScrollTable of
    ''' the topic's applications, or Nothing after logging any failure.
    ''' </summary>
    Private Function ColonnaDestra_BloccoApplicazioni(ByVal DBsys As OdbcConnection, ByVal objArgomento As AgomentAppList, ByVal StringaArgomenti As String) As Table
        Try
            Dim MyTable As Table
            Dim MyCell As TableCell

            Dim ScriptAzione As String = ""

            ' Adding a comma before splitting guarantees a final empty entry, which stands for the
            ' topic without a code and maps to the unsuffixed RigaApplicazioni ID. With A,B the
            ' entries are A, B and empty, so for topic A the script shows RigaApplicazioni_A and
            ' hides RigaApplicazioni_B and RigaApplicazioni.
            Dim ArrArgomenti() As String = (StringaArgomenti & ",").Split(",")
            For t = 0 To ArrArgomenti.Length - 1
                Dim CodArgop As String = ArrArgomenti(t)
                If CodArgop = objArgomento.codArgo Then
                    If CodArgop = "" Then
                        ScriptAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "').show();"
                    Else
                        ScriptAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "_" & CodArgop & "').show();"
                    End If
                Else
                    If CodArgop = "" Then
                        ScriptAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "').hide();"
                    Else
                        ScriptAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "_" & CodArgop & "').hide();"
                    End If
                End If
            Next

            Dim ScriptReverseAzione As String = ""
            ' The reverse script hides only this block's own body.
            If objArgomento.codArgo = "" Then
                ScriptReverseAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "').hide();"
            Else
                ScriptReverseAzione &= "$('" & Me.ClientID & "_" & "RigaApplicazioni" & "_" & objArgomento.codArgo & "').hide();"
            End If

            MyTable = New Table
            MyTable.CssClass = "BloccoApplicazioni"
            MyTable.Width = Unit.Percentage(100)
            MyTable.CellSpacing = 0
            MyTable.CellSpacing = 0
            Dim MyRow As New TableRow
            Dim MyHeader As New TableHeaderCell
            MyHeader.CssClass = "Header"
            ' A topic without a description gets the translated "vari" caption; otherwise the
            ' description is used as a translation key and shown as-is when no translation exists.
            If objArgomento.descArgo & "" <> "" Then
                If LanguagePWNET.ContainsKey(objArgomento.descArgo) = True Then
                    MyHeader.Text = LanguagePWNET.Item(objArgomento.descArgo)
                Else
                    MyHeader.Text = objArgomento.descArgo
                End If

            Else
                If LanguagePWNET.ContainsKey("vari") = True Then
                    MyHeader.Text = LanguagePWNET.Item("vari")
                Else
                    MyHeader.Text = "vari"
                End If

            End If
            ' The topic's own CSS class, when present, is added after Header.
            If (objArgomento.classe & "").Trim <> "" Then MyHeader.CssClass &= " " & (objArgomento.classe & "").Trim

            ' During a search the header click first clears the Ricerca box and hides the result
            ' list, then toggles. The toggle treats an empty inline display as shown: if so it
            ' hides just this body, otherwise it runs ScriptAzione to show it and hide the rest.
            If Request.Item("valore") & "" <> "" Then
                If objArgomento.codArgo = "" Then
                    MyHeader.Attributes.Add("onclick", "$('" & Me.ClientID & "_" & "Ricerca').value='';$('" & Me.ClientID & "_" & "ContainerScrollRicerca').hide();if ($('" & Me.ClientID & "_" & "RigaApplicazioni').style.display == '' ){" & ScriptReverseAzione & "}else{" & ScriptAzione & "};")
                Else
                    MyHeader.Attributes.Add("onclick", "$('" & Me.ClientID & "_" & "Ricerca').value='';$('" & Me.ClientID & "_" & "ContainerScrollRicerca').hide();if ($('" & Me.ClientID & "_" & "RigaApplicazioni" & "_" & objArgomento.codArgo & "').style.display == '' ){" & ScriptReverseAzione & "}else{" & ScriptAzione & "};")
                End If

            Else
                ' Without a search the click only toggles, using the same test on the inline
                ' display style.
                If objArgomento.codArgo = "" Then
                    MyHeader.Attributes.Add("onclick", "if ($('" & Me.ClientID & "_" & "RigaApplicazioni').style.display == '' ){" & ScriptReverseAzione & "}else{" & ScriptAzione & "};")
                Else
                    MyHeader.Attributes.Add("onclick", "if ($('" & Me.ClientID & "_" & "RigaApplicazioni" & "_" & objArgomento.codArgo & "').style.display == '' ){" & ScriptReverseAzione & "}else{" & ScriptAzione & "};")
                End If
            End If

            MyRow.Cells.Add(MyHeader)
            MyTable.Rows.Add(MyRow)

            Dim MyRowBody As New TableRow
            ' These body IDs must match the ones the show and hide scripts build, including the
            ' unsuffixed ID for the empty code.
            If objArgomento.codArgo = "" Then
                MyRowBody.ID = "RigaApplicazioni"
            Else
                MyRowBody.ID = "RigaApplicazioni_" & objArgomento.codArgo
            End If

            ' Every body starts hidden, so all topics are collapsed on first render.
            MyRowBody.Attributes.Add("style", "display:none")
            MyCell = New TableCell
            MyCell.CssClass = "Cella"

            Dim DashBoardContainer As ScrollTable
            Dim IDSCROLLTABLE As String = ""
            If objArgomento.codArgo = "" Then
                IDSCROLLTABLE = "ScrollApplicazioni"
            Else
                IDSCROLLTABLE = "ScrollApplicazioni_" & objArgomento.codArgo
            End If
            ' The ScrollTable ID follows the same suffix rule as the body row, so topics get
            ' distinct IDs.
            DashBoardContainer = New ControlliGrafici.ScrollTable(Me.Login, Me.ClientID, IDSCROLLTABLE, 150, True, 0)

            Dim ElencoApplicazioni As New Table
            ElencoApplicazioni.CssClass = "ElencoApplicazioniDashBoard"
            ElencoApplicazioni.CellSpacing = 0
            ElencoApplicazioni.CellSpacing = 0
            For Each CurrentApp As TelnoVan.TelnoVan.ModuloApplicazione In objArgomento.listApplist

                Dim AzioneClick As String = ""
                ' Same launch rules as the search results: old applications in the PWNETOLD
                ' window, mobile ones through the mobile/ path, others by their URL.
                If CurrentApp.Vecchia Then
                    Dim VariabliliGet As String
                    VariabliliGet = "?bypassalogin=true"
                    VariabliliGet += "&gruppoaziendaereditato=" & Login.GruppoAzienda
                    VariabliliGet += "&aziendaereditata=" & Login.Azienda
                    VariabliliGet += "&gruppoereditato=" & Login.Gruppo
                    VariabliliGet += "&utenteereditato=" & Login.Utente
                    VariabliliGet += "&applicazionedaaprire=" & Utility.CryptData(CurrentApp.Url)
                    AzioneClick = "window.open('" & Login.IndirizzoVecchiaPWNET & VariabliliGet & "','PWNETOLD');"
                Else
                    If CurrentApp.Mobile Then
                        Dim CodUtent As String = Utility.GetCodeValue(DBsys, "an_utenti", Login.Utente, "CODICE", "UTENTE", False, Nothing, "") & ""
                        AzioneClick = Utility.CreaScriptCambioTab("mobile/?bypasa=true&" & CurrentApp.Url.Replace("default.aspx?", "").Replace("Default.aspx?", ""), "")
                    Else
                        AzioneClick = Utility.CreaScriptCambioTab(CurrentApp.Url & "", "")
                    End If
                End If
                Dim Icona As String = CurrentApp.Icona & ""
                If Icona.Trim = "" Then Icona = "PWNET"

                Dim DescrizioneApp As String = CurrentApp.Descrizione & ""
                Dim Dictionary As New Generic.Dictionary(Of String, String)
                ' Mobile applications read their titles from the dictionary under
                ' mobile\Applications, the others from Applications.
                If CurrentApp.Mobile = True Then
                    Dictionary = Utility.GetDictionary(Login.Lingua, Server.MapPath("mobile\Applications\" & CurrentApp.Applicazione & "\Dictionary"), "title")
                Else
                    Dictionary = Utility.GetDictionary(Login.Lingua, Server.MapPath("Applications\" & CurrentApp.Applicazione & "\Dictionary"), "title")
                End If
                If Dictionary Is Nothing = False Then
                    If Dictionary.ContainsKey(DescrizioneApp) = True Then DescrizioneApp = Dictionary.Item(DescrizioneApp)
                End If

                Dim RigaApp As New TableRow
                Dim CellaApp As New TableCell
                CellaApp.Width = Unit.Percentage(20)
                Dim img As New HtmlInputButton
                img.Attributes.Add("class", "IconDivSmall " & Icona)
                CellaApp.Controls.Add(img)
                RigaApp.Cells.Add(CellaApp)
                CellaApp = New TableCell
                CellaApp.CssClass = "textTruncate"
                CellaApp.Width = Unit.Percentage(80)
                CellaApp.Text = DescrizioneApp
                RigaApp.Cells.Add(CellaApp)
                RigaApp.Attributes.Add("onclick", AzioneClick)
                ElencoApplicazioni.Rows.Add(RigaApp)
            Next

            DashBoardContainer.Body = ElencoApplicazioni


            MyCell.Controls.Add(DashBoardContainer)

            MyRowBody.Cells.Add(MyCell)

            MyTable.Rows.Add(MyRowBody)


            ' The finished block is returned to ColonnaDestra, which adds it to Controls.
            Return MyTable
        Catch ex As Exception
            Utility.LogRecord(ex, Login.Utente)
            ' Nothing tells the caller to skip this topic.
            Return Nothing
        End Try

    End Function

End Class
