''' <summary>
''' Renders web controls through Host and checks the HTML they produce, mostly with regular
''' expressions: the SelezionaData date field, ScrollTable, ToolBar and Tabs, PWWindow and the
''' window classes, FileUpload and its engine, plus the workbook file ExcelMaker writes. Each render
''' builds a fresh page with a session over Host.Root, and captions such as "Calendario" or "Sì"
''' come from the dictionaries Host.Dizionario writes there beforehand. Encrypted values found in
''' the markup are checked by decrypting them with a TelnoVan built from the same Host.Accesso
''' login. Patterns allow either attribute order where two attributes of one tag are checked.
''' </summary>
Public Class SelezionaDataTests
    ''' <summary>
    ''' Writes the dictionary entry calendar = Calendario, builds the control with id Dt and
    ''' container DP, lets Prepara set it up, then renders it on a default page.
    ''' </summary>
    Private Shared Function Data(Optional Prepara As Action(Of SelezionaData.SelezionaData) = Nothing) As String
        Host.Dizionario("Applications/SelezionaData/Dictionary", "calendar", "Calendario")
        Dim D As New SelezionaData.SelezionaData(Host.Accesso(), "Dt", "DP")
        If Prepara IsNot Nothing Then Prepara(D)
        Return Host.Render(D)
    End Function

    <Fact>
    Public Sub RendersDateFieldsAndPickerCall()
        ' Parse reads yyyyMMdd: "20240305" gives day 5 and month 3 without leading zeros, and year
        ' 2024. With a date set, the current-date cell is hidden.
        Dim Html = Data(Sub(D) D.Parse("20240305"))
        Assert.Matches("id=""Dt_Giorno""[^>]*value=""5""|value=""5""[^>]*id=""Dt_Giorno""", Html)
        Assert.Matches("value=""3""[^>]*id=""Dt_Mese""|id=""Dt_Mese""[^>]*value=""3""", Html)
        Assert.Matches("value=""2024""[^>]*id=""Dt_Anno""|id=""Dt_Anno""[^>]*value=""2024""", Html)
        Assert.Matches("id=""Dt_CellCurrDate""[^>]*display:none", Html)
        ' The picker call sits in AjaxExecute with HTML-encoded quotes (&#39;); group 1 is the
        ' request URL, posted to container DP.
        Dim Url = Regex.Match(Html, "AjaxExecute\(&#39;(.*?)&#39;,&#39;DP&#39;,&#39;POST&#39;\)").Groups(1).Value
        Assert.StartsWith("app=SelezionaData&amp;pwfactory=01&amp;loginid=L1&amp;sessionid=S1&amp;dbstring=", Url)
        ' The dbstring value is decoded from HTML and then decrypted, and it must give back
        ' Accesso's DBString.
        Dim Db = HttpUtility.HtmlDecode(Regex.Match(Url, "dbstring=([^&]*)&").Groups(1).Value)
        Assert.Equal(Host.Accesso().DBString, New TelnoVan.TelnoVan(Host.Accesso()).DecryptData(Db))
        ' The selected year is read from Dt_Anno when the picker opens, not fixed at render time.
        Assert.Contains("&amp;id=Dt&amp;container=DP&amp;selectedyear=&#39;+Dt_Anno.value+&#39;", Url)
        Assert.Contains("Title=""Calendario""", Html)
    End Sub

    <Fact>
    Public Sub InvalidOrEmptyDateLeavesFieldsBlank()
        ' 30 February is not a date, so no field gets a numeric value; the clear cell is hidden
        ' and the current-date cell stays visible.
        Dim Html = Data(Sub(D) D.Parse("20240230"))
        Assert.DoesNotMatch("value=""\d+""", Html)
        Assert.Matches("id=""Dt_CellClear""[^>]*display:none", Html)
        Assert.DoesNotMatch("id=""Dt_CellCurrDate""[^>]*display:none", Html)
    End Sub

    <Fact>
    Public Sub DisabledControlIsReadOnlyWithoutPicker()
        Dim Html = Data(Sub(D) D.Enable = False)
        ' Three read-only fields are expected, and there is no picker call.
        Assert.Equal(3, Regex.Matches(Html, "readonly=""readonly""", RegexOptions.IgnoreCase).Count)
        Assert.DoesNotContain("AjaxExecute", Html)
        Assert.Contains("SelezionaDataDisable", Html)
    End Sub

    <Fact>
    Public Sub OnChangeRunsOnEveryFieldAndInThePickerCallback()
        Dim Html = Data(Sub(D) D.OnChange = "Ricarica();")
        ' The handler is expected five times in the markup; the copy inside the picker URL is
        ' encrypted, so it is decoded and decrypted before checking.
        Assert.Equal(5, Regex.Matches(Html, "Ricarica\(\);").Count)
        Dim Ev = HttpUtility.HtmlDecode(Regex.Match(Html, "evonchange=([^&']*)").Groups(1).Value)
        Assert.StartsWith("Ricarica();if ($('Dt_Giorno')", New TelnoVan.TelnoVan(Host.Accesso()).DecryptData(Ev))
        ' GetRequest builds a query fragment from the prefixed fields, padding year to 4 and month
        ' and day to 2 digits, e.g. 2024, 3, 5 gives d=20240305.
        Assert.Equal("&d=' + PadLeftNumber($('C_Dt_Anno').value, 4) + PadLeftNumber($('C_Dt_Mese').value, 2) + PadLeftNumber($('C_Dt_Giorno').value, 2) +'", SelezionaData.SelezionaData.GetRequest("C", "Dt", "d"))
    End Sub
End Class

Public Class ScrollTableTests
    Private Shared Function Tabella(ParamArray Righe As String()) As Table
        Dim T As New Table
        For Each R In Righe
            Dim Riga As New TableRow : Riga.Cells.Add(New TableCell With {.Text = R}) : T.Rows.Add(Riga)
        Next
        Return T
    End Function

    <Fact>
    Public Sub WrapsBodyRowsInScrollablePanelUnderHeader()
        ' The header renders first, then the scrollbar-width variable and the ContainerScrollable
        ' div with id Scr holding the body rows; the script receives the height as the string
        ' '300'.
        Dim S As New ControlliGrafici.ScrollTable(Host.Accesso(), "Pad", "Scr", 300) With {.Header = Tabella("Titolo"), .Body = Tabella("R1", "R2")}
        Dim Html = Host.Render(S)
        Assert.Matches("(?s)Titolo.*var\(--scrlW, 17px\).*id=""Scr"" class=""ContainerScrollable"".*R1.*R2", Html)
        Assert.Contains("ScrollaContainer('Pad_Scr','300', false);", Html)
        Assert.DoesNotContain("FooterScrollCell", Html)
    End Sub

    <Fact>
    Public Sub FullHeightAndUnalignedFooterAndMissingBody()
        ' With these extra arguments and ConsideraAltezzaCompleta, the script targets the
        ' Pad_Scr_Complete element and gets true; the footer cell is expected to span two columns.
        Dim S As New ControlliGrafici.ScrollTable(Host.Accesso(), "Pad", "Scr", 300, True, 0, False) With {.Body = Tabella("R1"), .Footer = Tabella("Totale"), .ConsideraAltezzaCompleta = True}
        Dim Html = Host.Render(S)
        Assert.Contains("ScrollaContainer('Pad_Scr_Complete','300', true);", Html)
        Assert.Matches("id=""Scr_FooterScrollCell""[^>]*colspan=""2""|colspan=""2""[^>]*id=""Scr_FooterScrollCell""", Html)
        ' Without a Body the control renders nothing at all.
        Assert.Equal("", Host.Render(New ControlliGrafici.ScrollTable(Host.Accesso(), "Pad", "Scr", 300) With {.Header = Tabella("Titolo")}))
    End Sub
End Class

Public Class BarTests
    <Fact>
    Public Sub ToolBarBindsFunctionKeysToItsButtons()
        Dim T As New ControlliGrafici.ToolBar(Host.Accesso(), "TB", False)
        ' Only the first button gets a function key; its hidden field TB_Tasto0 shows [F2], while
        ' the second button has no key field.
        T.AddButton("Salva();", "BtnSave", "Salva", ControlliGrafici.KeyboardManager.KeyboardButtonsFunction.F2Key)
        T.AddButton("Stampa();", "BtnPrint", "Stampa")
        Dim Html = Host.Render(T)
        Assert.Matches("(?s)id=""TB0"".*BtnSave tool-baseperitem"" onclick=""Salva\(\);"".*id=""TB_Tasto0""[^>]*value=""\[F2\]"".*id=""TB1"".*Stampa\(\);", Html)
        Assert.DoesNotContain("TB_Tasto1", Html)
        ' The key map sends F2Key to TB_Tasto0 and lists the other keys with empty targets.
        Assert.Contains("FunctionKeyGroupList.set('TB',$H({'F2Key':'TB_Tasto0','F3Key':'',", Html)
    End Sub

    <Fact>
    Public Sub TabsMarkTheSelectedTab()
        Dim T As New ControlliGrafici.Tabs(Host.Accesso())
        T.Add("Vai(1);", "Testata", True) : T.AddDivisor() : T.Add("Vai(2);", "Righe", Title:="Dettaglio", WithData:=True)
        Dim Html = Host.Render(T)
        Assert.Matches("(?s)OnClick=""Vai\(1\);"" Class=""TabBarTab TabActive"">.*Testata.*Class=""TabDivisor"".*OnClick=""Vai\(2\);"" Class=""TabBarTab TabInactive WithData"" title=""Dettaglio"">.*Righe", Html)
        Assert.Contains("colspan=""8""", Html) ' the spacer row spans the spacer and tab cell of each entry and the two closing cells
    End Sub
End Class

Public Class PWWindowTests
    ''' <summary>
    ''' The %PARAMETRO% placeholder is replaced by the parameter given to the window, e.g. "12"
    ''' gives "Quantità 12 oltre il limite".
    ''' </summary>
    Private Shared ReadOnly Lingua As New Dictionary(Of String, String) From {{"at_qta", "Quantità %PARAMETRO% oltre il limite"}, {"errore", "Errore"}}

    ' PWWindow rendered, as in an application's user control "Main"; returns the window it chose.
    Private Shared Function Finestra(Info As Object, Optional Funzioni As Dictionary(Of String, String) = Nothing, Optional ByRef Html As String = Nothing) As Control
        Host.Dizionario("Applications/WebWindow/Dictionary", "yes", "Sì")
        Dim P = Host.Pagina(Of Host.Sito)(Query:="container2=Cnt"), Main As New UserControl With {.ID = "Main"}
        Dim W As New WebWindow.PWWindow(Host.Accesso(), Lingua, If(Funzioni, New Dictionary(Of String, String)), Info, P.Request, "12")
        Main.Controls.Add(W)
        Html = Host.Render(Main, P)
        Return If(W.Controls.Count = 0, Nothing, W.Controls(0))
    End Function

    <Fact>
    Public Sub CodeMarkerChoosesTheWindow()
        ' The message code is expected to pick the window: "at_" gives a warning, "er_" an error
        ' titled from Lingua's "errore" even though "er_salvataggio" is not in Lingua, and "dm_" a
        ' question.
        Dim A = DirectCast(Finestra("at_qta"), WebWindow.InfoWindow)
        Assert.Equal("WindowAttenzione", A.ID)
        Assert.Equal(WebWindow.InfoWindow.IconType.Warning, A.Icon)
        Assert.Equal("Quantità 12 oltre il limite", A.Message)
        Dim Html As String = Nothing, E = DirectCast(Finestra("er_salvataggio", Nothing, Html), WebWindow.InfoWindow)
        Assert.Equal("WindowErrore", E.ID)
        Assert.Equal("Errore", E.Title)
        Assert.Contains("Class=""Error""", Html)
        Assert.Contains("id=""Main_WindowErrore_Ok""", Html)
        Assert.Contains("'EnterKey':'Main_WindowErrore_Ok'", Html)
        Assert.Contains("win.setContent('Main_InfoContainer')", Html)
        Dim D = DirectCast(Finestra("dm_elimina", Nothing, Html), WebWindow.QuestionWindow)
        Assert.Contains("value=""Sì""", Html)
        ' Confirming re-posts to container Cnt from the page query, adding confermato=true.
        Assert.Equal("AjaxExecute('&confermato=true','Cnt','POST');", D.ActionOnYes)
    End Sub

    <Fact>
    Public Sub PlainInformationOnlyWhenConfirmationsAreOn()
        ' A message without a known marker makes no window unless MESSAGGIOCONFERMA is "true".
        Assert.Null(Finestra("Salvato"))
        Assert.Equal("WindowInformazioni", Finestra("Salvato", New Dictionary(Of String, String) From {{"MESSAGGIOCONFERMA", "true"}}).ID)
    End Sub

    <Fact>
    Public Sub BlockingChecksListEachMessage()
        ' One blocking entry uses a Lingua code with parameter 7, the other a plain text with a
        ' note; each message line ends in <br/>, and the window height expected is 180.
        Dim Bloccanti As New Hashtable From {{"EL_1", New ResultBlk With {.Messaggi = "at_qta", .Parametri = "7", .Nota = ""}}, {"PR_2", New ResultBlk With {.Messaggi = "Fermo", .Nota = "nota"}}}
        Dim W = DirectCast(Finestra(New Hashtable From {{TipoBloccoMov.Bloccante, Bloccanti}, {TipoBloccoMov.Segnalazione, New Hashtable}}), WebWindow.InfoWindow)
        Assert.Equal("WindowBlk", W.ID)
        Assert.Contains("Quantità 7 oltre il limite<br/>", W.Message)
        Assert.Contains("Fermo<br/>nota<br/>", W.Message)
        Assert.Equal(180, W.Height)
    End Sub
End Class

Public Class WindowTests
    ' Windows placed on the page itself: each shows its message and icon, and its script names the content and buttons by the ids they render with.
    <Fact>
    Public Sub WindowsOnThePageShowTheirContent()
        Host.Dizionario("Applications/WebWindow/Dictionary", "yes", "Sì")
        ' ConfirmWindow shows the ContainerConfirm content and binds Enter to its Ok button;
        ' AlertWindow and QuestionWindow both use ContainerQuestion, binding the Yes and No keys
        ' to Ok and Annulla.
        Dim Html = Host.Render(New WebWindow.ConfirmWindow(Host.Accesso(), "Conf") With {.Message = "Stampa completata"})
        Assert.Contains("id=""ContainerConfirm""", Html)
        Assert.Contains("win.setContent('ContainerConfirm')", Html)
        Assert.Contains("'EnterKey':'Conf_Ok'", Html)
        Html = Host.Render(New WebWindow.AlertWindow(Host.Accesso(), "Avviso") With {.Message = "Quantita oltre il limite"})
        Assert.Contains("Quantita oltre il limite", Html)
        Assert.Contains("win.setContent('ContainerQuestion')", Html)
        Assert.Contains("'YesKey':'Avviso_Ok'", Html)
        Html = Host.Render(New WebWindow.QuestionWindow(Host.Accesso(), "Domanda") With {.Icon = WebWindow.QuestionWindow.IconType.Warning})
        Assert.Contains("Class=""Warning""", Html)
        Assert.Contains("win.setContent('ContainerQuestion')", Html)
        Assert.Contains("'NoKey':'Domanda_Annulla'", Html)
    End Sub
End Class

Public Class ExcelMakerTests
    <Fact>
    Public Sub WritesWorkbookAReaderOpens()
        ' The thread culture is set to it-IT, which writes decimals with a comma, so the checks
        ' for "3.5" and "15.5" show the file uses a point whatever the culture; Finally restores
        ' the culture.
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Dim File = Path.Combine(Host.Root, "libro.xml")
        Try
            Dim X As New ExcelMaker.ExcelMaker
            Dim Stile As New ExcelMaker.ExcelMaker.StyleSheet With {.Name = "Tit"}
            Stile.Font.Enable = True : Stile.Font.Bold = True
            X.StyleCollection = New ArrayList From {Stile}
            ' Sheet name to a list of rows, each a list of cell values: a string, a decimal, a
            ' date and an integer.
            X.DataCollection = New Hashtable From {{"Foglio", New ArrayList From {New ArrayList From {"Codice", 3.5D, New Date(2024, 3, 5, 14, 30, 0)}, New ArrayList From {"A1", 2}}}}
            X.IndexCollection = New ArrayList From {"Foglio"}
            ' Styles are keyed by sheet, then "row/column": "0/0" is the first cell, and CellSpan
            ' 1 is expected as MergeAcross="1".
            X.ApplyStyleCollection = New Hashtable From {{"Foglio", New Hashtable From {{"0/0", New ExcelMaker.ExcelMaker.CellProperty With {.StyleName = "Tit", .CellSpan = 1}}}}}
            X.AltezzaRighe = 15.5D
            X.Orientamento = ExcelMaker.ExcelMaker.ValoreOrientamento.Orizzontale
            X.GenerateFile(File)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
        Dim Doc As New XmlDocument : Doc.Load(File)
        Dim Ns As New XmlNamespaceManager(Doc.NameTable)
        Ns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet") : Ns.AddNamespace("x", "urn:schemas-microsoft-com:office:excel")
        Assert.NotNull(Doc.SelectSingleNode("/ss:Workbook/ss:Styles/ss:Style[@ss:ID='Tit']/ss:Font[@ss:Bold='1']", Ns))
        Dim Foglio = Doc.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Foglio']", Ns)
        Assert.Equal("Landscape", Foglio.SelectSingleNode("x:WorksheetOptions/x:PageSetup/x:Layout/@x:Orientation", Ns).Value)
        Dim Righe = Foglio.SelectNodes("ss:Table/ss:Row", Ns)
        Assert.Equal(2, Righe.Count)
        Assert.Equal("15.5", Righe(0).Attributes("ss:Height").Value)
        Dim Celle = Righe(0).SelectNodes("ss:Cell", Ns)
        Assert.Equal("Tit", Celle(0).Attributes("ss:StyleID").Value)
        Assert.Equal("1", Celle(0).Attributes("ss:MergeAcross").Value)
        Dim Dati = Righe(0).SelectNodes("ss:Cell/ss:Data", Ns).Cast(Of XmlNode).Select(Function(N) N.Attributes("ss:Type").Value & ":" & N.InnerText)
        ' Each cell type is checked, and the date is expected in ISO form with milliseconds.
        Assert.Equal({"String:Codice", "Number:3.5", "DateTime:2024-03-05T14:30:00.000"}, Dati)
        Assert.Null(Righe(1).SelectSingleNode("ss:Cell/@ss:StyleID", Ns))
    End Sub
End Class

Public Class FileUploadTests
    <Fact>
    Public Sub ControlPointsIframeAtEngineWithEncryptedTarget()
        ' An empty entry in AcceptedFiles is expected to be dropped: the address ends with
        ' pdf%2Cjpg.
        Dim U As New Global.FileUpload.FileUpload(Host.Accesso(), "Up", "Win", "doc\a.pdf") With {.OnUpload = "Fatto();", .AcceptedFiles = New List(Of String) From {"pdf", "", "jpg"}}
        Dim Html = Host.Render(U, Host.Pagina(Of Host.Sito)("Applications/Ordini/Ordini.aspx"))
        Dim Src = HttpUtility.HtmlDecode(Regex.Match(Html, "src=""([^""]*)""").Groups(1).Value)
        ' The page lives in Applications/Ordini, so the engine address is built from that folder;
        ' the save path travels encrypted.
        Assert.StartsWith("http://127.0.0.1/Applications/Ordini/applications/fileupload/fileuploadengine.aspx?id=Win_Up&width=100&savepathname=", Src)
        Assert.Equal("doc\a.pdf", New TelnoVan.TelnoVan(Host.Accesso()).DecryptData(Regex.Match(Src, "savepathname=([^&]*)").Groups(1).Value))
        Assert.EndsWith("&pwfactory=01&mobile=false&acceptedFiles=pdf%2Cjpg", Src)
        Assert.Matches("id=""Win_Up_EVENTOUPLOAD""[^>]*OnClick=""Fatto\(\);""|OnClick=""Fatto\(\);""[^>]*id=""Win_Up_EVENTOUPLOAD""", Html)
    End Sub

    <Fact>
    Public Sub IframeAddressIgnoresSlashesInTheQuery()
        ' The query contains slashes (01/02/2024), yet the address starts at the root, as the page
        ' Default.aspx is at the root.
        Dim Html = Host.Render(New Global.FileUpload.FileUpload(Host.Accesso(), "Up", "", "a.pdf"), Host.Pagina(Of Host.Sito)("Default.aspx", "app=Ordini&data=01/02/2024"))
        Assert.Contains("src=""http://127.0.0.1/applications/fileupload/fileuploadengine.aspx?id=Up", Html)
    End Sub

    ''' <summary>
    ''' Carica gives the engine a form, sets Page's private isPostBack field through reflection and
    ''' calls OnLoad directly, so the load runs as for a posted upload.
    ''' </summary>
    Private Class Motore : Inherits Global.FileUpload.FileUploadEngine
        Sub Carica()
            FileUploadForm = New HtmlControls.HtmlForm
            GetType(Page).GetField("isPostBack", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Me, True)
            OnLoad(EventArgs.Empty)
        End Sub
    End Class

    <Fact>
    Public Sub EngineSavesThePostedFile()
        ' A random company code keeps the save folder apart from other runs, and the multipart
        ' boundary is random too.
        Dim Ditta = "T" & Guid.NewGuid.ToString("N").Substring(0, 8), B = "----wc" & Guid.NewGuid.ToString("N")
        Dim Nome = New TelnoVan.TelnoVan(Host.Accesso()).CryptData("caricato.txt")
        Dim Corpo = Text.Encoding.UTF8.GetBytes("--" & B & vbCrLf & "Content-Disposition: form-data; name=""file""; filename=""a.txt""" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "contenuto" & vbCrLf & "--" & B & "--" & vbCrLf)
        Dim P = Host.Pagina(Of Motore)("Applications/FileUpload/FileUploadEngine.aspx", "id=Up&pwfactory=" & Ditta & "&savepathname=" & HttpUtility.UrlEncode(Nome), Corpo, "multipart/form-data; boundary=" & B)
        P.Carica()
        ' The file is expected under the name decrypted from savepathname, not under the uploaded
        ' name a.txt, in the Temp GENERIC folder of that company.
        Dim Cartella = New TelnoVan.TelnoVan(New StrutturaLogin With {.Azienda = Ditta}).CreatePath(TypePath.Temp, "GENERIC")
        Try
            Assert.Equal("contenuto", File.ReadAllText(Cartella & "caricato.txt"))
        Finally
            ' Cartella ends with a separator, so the first GetDirectoryName only drops it and the
            ' second gives the parent: for "a/b/c/" the result is "a/b", which is removed with
            ' everything under it.
            Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(Cartella)), True)
        End Try
    End Sub
End Class
