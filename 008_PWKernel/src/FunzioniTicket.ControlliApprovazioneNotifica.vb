' Builds the HTML block of approval buttons that goes into a ticket notification email. It does so
' only for approval categories, and only when the ticket parameters enable email approval and
' supply an approval link. Each button points to that link with a single "r" query value, which is
' an AES-256 encrypted parameter string built here or by LinkApproval. The category decides the
' layout. Plain approvals get approve and deny buttons. Access approvals get one button per guest
' group. Portal access reads matching customers from every configured company database. Dashboard
' access gets two buttons. Any failure is logged and yields an empty string, so the email simply
' carries no buttons.
Imports System.Net.Mail
Imports TelnoVan
Imports TelnoVan.Extensions
Imports System.Web.HttpUtility
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO

Partial Public Class FunzioniTicket

    ''' <summary>
    ''' Returns the button HTML, or "" when the category is not an approval, when the
    ''' USAMAILXAPPROVAZIONE flag is off, blank or missing, when LINKAPPROVAZIONE is blank, or when
    ''' any step throws. The connection and transaction passed in are used for the ticket's own
    ''' lookups (guest code, extra parameters, tables). Portal access instead opens its own
    ''' connections per company.
    ''' </summary>
    Private Function GeneraControlliApprovazioneNotifica(ByRef DBData As Odbc.OdbcConnection, ByRef DBDataTran As Odbc.OdbcTransaction, ObjTicket As Ticket, ObjTipo As Tipologia, CodiceUtenteAssegnato As String, ListaParametriTicket As Dictionary(Of String, String), Language As Dictionary(Of String, String)) As String
        Try
            Dim TestoMail = ""
            ' Boolean.Parse accepts only "True" or "False" in any letter case. Any other non-blank
            ' text throws FormatException, which the Catch below logs, and the method then returns
            ' "".
            If IsApproval(ObjTipo.Categoria) AndAlso ListaParametriTicket.ContainsKey("USAMAILXAPPROVAZIONE") AndAlso If(ListaParametriTicket("USAMAILXAPPROVAZIONE"), "").Trim <> "" AndAlso Boolean.Parse(If(ListaParametriTicket("USAMAILXAPPROVAZIONE"), "").Trim) Then
                ''''Costruisco eventuale link approvazione
                If ListaParametriTicket.ContainsKey("LINKAPPROVAZIONE") AndAlso If(ListaParametriTicket("LINKAPPROVAZIONE"), "").Trim <> "" Then
                    ' One inline style string shared by every button in every category. Border and
                    ' background colour are added separately per button.
                    Dim StyleB = "padding:5px 12px;border-radius:5px;color:#fff;font-weight:700;cursor:pointer;"
                    StyleB &= "box-shadow:1px 1px 2px 0 rgba(0,0,0,.3);outline:0;display:inline-block;text-decoration:none;"
                    Dim colHEXBtnApp = "#44c06b"
                    ' The Color objects feed WebControls properties in the portal and dashboard
                    ' layouts. The hex strings are used directly in the hand-written HTML of the
                    ' other two layouts.
                    Dim colApp = Colors.ColorFromHEX(colHEXBtnApp)
                    Dim colHEXBtnNonApp = "#ed1c24"
                    Dim colNonApp = Colors.ColorFromHEX(colHEXBtnNonApp)
                    TestoMail &= "<br/>"
                    ' Base address for every button. Each link is this address plus "?r=" and an
                    ' encrypted payload.
                    Dim hAddressApprove = If(ListaParametriTicket("LINKAPPROVAZIONE"), "").Trim
                    ' The same key encrypts every payload in this method, including those produced
                    ' through LinkApproval.Encrypted.
                    Dim key = "REPLACE_WITH_32_CHAR_SECRET_KEY!"
                    Select Case ObjTipo.Categoria
                        Case Categoria.Approvazione, Categoria.ApprovazionePermessi, Categoria.ApprovazioneDocumenti
                            ' Approve and deny payloads carry the same fields: today as yyyyMMdd,
                            ' ticket key, company, assigned user. They differ only in a=1 versus
                            ' a=0, and the two strings list the fields in different orders.
                            Dim StringaApprova = "d=" & Date.Today.ToString("yyyyMMdd") & "&a=1&k=" & ObjTicket.Chiave & "&c=" & Login.Azienda & "&u=" & CodiceUtenteAssegnato
                            Dim StringaNoApprova = "k=" & ObjTicket.Chiave & "&c=" & Login.Azienda & "&u=" & CodiceUtenteAssegnato & "&d=" & Date.Today.ToString("yyyyMMdd") & "&a=0"
                            Dim ReturnStringApp = Utility.AES_Encrypt(StringaApprova, key, TelnoVan.TelnoVan.AESKeySize.AES256)
                            ' An empty ciphertext is treated as a failure. The exception message
                            ' includes the plain payload, which reaches the log through the Catch.
                            If (ReturnStringApp Is Nothing OrElse ReturnStringApp.Trim = "") Then Throw New Exception("er_AES_Encrypt_" & StringaApprova)
                            Dim ReturnStringNoApp = Utility.AES_Encrypt(StringaNoApprova, key, TelnoVan.TelnoVan.AESKeySize.AES256)
                            If (ReturnStringNoApp Is Nothing OrElse ReturnStringNoApp.Trim = "") Then Throw New Exception("er_AES_Encrypt_" & StringaNoApprova)
                            ' Outer full-width table wrapping an inner table with one row holding
                            ' the approve cell and then the deny cell.
                            TestoMail &= "<table width='100%' cellspacing='0' cellpadding='0'>"
                            TestoMail &= "<tr>"
                            TestoMail &= "<td>"
                            TestoMail &= "<table cellspacing='5' cellpadding='2'>"
                            TestoMail &= "<tr>"
                            TestoMail &= "<td style='border-radius:5px;background-color:" & colHEXBtnApp & ";'>"
                            TestoMail &= "<a href='" & hAddressApprove & "?r=" & ReturnStringApp & "' target='_blank' style='border:1px solid " & colHEXBtnApp & ";" & StyleB & "'>"
                            TestoMail &= If(Language.ContainsKey("approva"), Language("approva"), "approva")
                            TestoMail &= "</a>"
                            TestoMail &= "</td>"
                            TestoMail &= "<td style='border-radius:5px;background-color:" & colHEXBtnNonApp & ";'>"
                            TestoMail &= "<a href='" & hAddressApprove & "?r=" & ReturnStringNoApp & "' target='_blank' style='border:1px solid " & colHEXBtnNonApp & ";" & StyleB & "'>"
                            TestoMail &= If(Language.ContainsKey("nonapprovare"), Language("nonapprovare"), "nonapprovare")
                            TestoMail &= "</a>"
                            TestoMail &= "</td>"
                            TestoMail &= "</tr>"
                            TestoMail &= "</table>"
                            TestoMail &= "</td>"
                            TestoMail &= "</tr>"
                            TestoMail &= "</table>"
                        ' Access approval: one green button per admissible guest group, laid out
                        ' five per row, followed by a single red deny button.
                        Case Categoria.ApprovazioneAccesso
                            TestoMail &= "<table width='100%' cellspacing='0' cellpadding='0'>"
                            TestoMail &= "<tr>"
                            TestoMail &= "<td>"
                            TestoMail &= "<table cellspacing='5' cellpadding='2'>"
                            ' i counts group buttons for the five-per-row wrapping. FirstCol
                            ' records whether a row tag has been opened and therefore needs
                            ' closing.
                            Dim i As Integer = 0
                            Dim FirstCol = False
                            Dim AccSuperAdmin As New FunzioniGestioneAccessiHR(Login)
                            Dim ListaGruppiAmmessi = AccSuperAdmin.RecuperaListaGruppiOspiti(DBData, DBDataTran)
                            Dim CodiceOspite As String = ""
                            ' Extra parameters for this ticket type are stored in a per-type table
                            ' named after the type code. If that table does not exist,
                            ' CodiceOspite stays "" and the check below throws.
                            Dim codeTable = "dt_ticket_pa_" & ObjTipo.Codice
                            If Utility.DoesTableExists(DBData, DBDataTran, codeTable, True) Then
                                Dim ObjParAggiuntivi = New FunzioniParametriAggiuntivi(Login)
                                Dim tmpCodiceOspite = ObjParAggiuntivi.recuperaValoreParametro(DBData, DBDataTran, codeTable, FunzioniParametriAggiuntivi.keyType.chiave, ObjTicket.Chiave, "CODICEOSPITE", 1)
                                If Not tmpCodiceOspite Is Nothing Then CodiceOspite = tmpCodiceOspite
                            End If
                            ' A guest code is required. Without it the whole button block is
                            ' abandoned and the method returns "".
                            If (CodiceOspite Is Nothing OrElse CodiceOspite.Trim = "") Then Throw New Exception("er_CodiceOspite " & codeTable & " " & ObjTicket.Chiave)
                            ' Shared payload tail for every button in this category. Each button
                            ' prefixes its own gr= group value and a=0.
                            Dim StringaLinkApprovazioni = "d=" & Date.Today.ToString("yyyyMMdd") & "&k=" & ObjTicket.Chiave & "&c=" & Login.Azienda & "&u=" & CodiceUtenteAssegnato & "&os=" & CodiceOspite
                            Dim ReturnStringApp = ""
                            For Each Gruppo As FunzioniGestioneAccessiHR.AnagraficaGruppiAccesso In ListaGruppiAmmessi
                                ' Opens a new row at every multiple of five and closes the
                                ' previous one first. For example, with 7 groups: i=0 opens row 1,
                                ' and i=5 closes row 1 and opens row 2, which then holds groups 6
                                ' and 7.
                                If i Mod 5 = 0 Then
                                    If FirstCol Then
                                        TestoMail &= "</tr>"
                                    End If
                                    TestoMail &= "<tr>"
                                    FirstCol = True
                                End If
                                ' Each group button's payload names its group code. The deny
                                ' button below sends the same payload with an empty gr value.
                                ReturnStringApp = Utility.AES_Encrypt("gr=" & Gruppo.Codice & "&a=0" & "&" & StringaLinkApprovazioni, key, TelnoVan.TelnoVan.AESKeySize.AES256)
                                If (ReturnStringApp Is Nothing OrElse ReturnStringApp.Trim = "") Then Throw New Exception("er_AES_Encrypt_gr=" & Gruppo.Codice & "&a=0" & "&" & StringaLinkApprovazioni)
                                TestoMail &= "<td style='border-radius:5px;background-color:" & colHEXBtnApp & ";'>"
                                TestoMail &= "<a href='" & hAddressApprove & "?r=" & ReturnStringApp & "' target='_blank' style='border:1px solid " & colHEXBtnApp & ";" & StyleB & "'>"
                                TestoMail &= If(Language.ContainsKey("approva"), Language("approva"), "approva") & " - Gr. " & If(Gruppo.Descrizione, "").Trim
                                TestoMail &= "</a>"
                                TestoMail &= "</td>"
                                i += 1
                            Next
                            ' With no groups no row was opened, so one is opened here to hold the
                            ' deny button alone.
                            If Not FirstCol Then
                                TestoMail &= "<tr>"
                                FirstCol = True
                            End If
                            ReturnStringApp = Utility.AES_Encrypt("gr=&a=0&" & StringaLinkApprovazioni, key, TelnoVan.TelnoVan.AESKeySize.AES256)
                            If (ReturnStringApp Is Nothing OrElse ReturnStringApp.Trim = "") Then Throw New Exception("er_AES_Encrypt_gr=&a=0&" & StringaLinkApprovazioni)
                            ' The deny button always lands in the last open row. In the 7-group
                            ' example it becomes the third cell of row 2, which is then closed by
                            ' the If below.
                            TestoMail &= "<td style='border-radius:5px;background-color:" & colHEXBtnNonApp & ";'>"
                            TestoMail &= "<a href='" & hAddressApprove & "?r=" & ReturnStringApp & "' target='_blank' style='border:1px solid " & colHEXBtnNonApp & ";" & StyleB & "'>"
                            TestoMail &= If(Language.ContainsKey("nonapprovare"), Language("nonapprovare"), "nonapprovare")
                            TestoMail &= "</a>"
                            TestoMail &= "</td>"
                            If FirstCol Then
                                TestoMail &= "</tr>"
                            End If
                            TestoMail &= "</table>"
                            TestoMail &= "</td>"
                            TestoMail &= "</tr>"
                            TestoMail &= "</table>"
                        ' Portal access: looks up the customer whose VAT number is the ticket's
                        ' DISP value in every configured company database. It then offers an
                        ' "approve all" button, one button per combination of matched customers,
                        ' and a block button.
                        Case Categoria.ApprovazioneAccessoPortale
                            Dim ObjPegasoWeb As New FunzioniPegasoWeb(Login)
                            Dim ListaParametriAggiuntivi As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(DBData, DBDataTran, ObjTicket.Chiave)
                            ' First throws InvalidOperationException when the ticket has no DISP,
                            ' MAIL or APP extra parameter. The Catch then returns "".
                            Dim DISP = ListaParametriAggiuntivi.First(Function(P As ParametroAggiuntivoTicket) P.Nome = "DISP").Valore
                            Dim MAIL = ListaParametriAggiuntivi.First(Function(P As ParametroAggiuntivoTicket) P.Nome = "MAIL").Valore
                            Dim APP = ListaParametriAggiuntivi.First(Function(P As ParametroAggiuntivoTicket) P.Nome = "APP").Valore
                            'PRENDO TUTTE LE AZIENDEENTITA' E CERCO IL CLIENTE . SE TROVATO LO AGGIUNGO A DITTA | CLIENTE ALTRIMENTI INDIVIDUO SE LA "BASE DEL CLIENTE" è LA DITTA
                            '-> MI RECUPERO TUTTE LE AZIENDEENTITA' PER IL PEGASOWEB
                            Dim ParametriAziende = Utility.GetParameters("GestionePegasoWeb", "", True)
                            Dim ListaCodiciAziende As New Dictionary(Of Integer, String)
                            ' Company codes come from the comma-separated AZIENDEENTITA setting. A
                            ' missing setting or empty items give an empty list, so no database is
                            ' queried.
                            Dim ListaDitte = If(ParametriAziende.ContainsKey("AZIENDEENTITA"), ParametriAziende("AZIENDEENTITA"), "").Split({","}, StringSplitOptions.RemoveEmptyEntries)
                            Dim ListaAziende = ObjPegasoWeb.RecuperaAziende(ListaDitte)
                            Dim ListaClienti As New Dictionary(Of String, List(Of DataRow))
                            Dim SQL = "select E.DITTA AS DITTA,E.CODICE AS CODICE,E.RAGIONE AS RAGIONE, I.INDIRIZZO AS INDIRIZZO,I.CIVICO AS CIVICO,I.LOCALITA AS LOCALITA,I.PROVINCIA AS PROVINCIA,I.CAP AS CAP,I.NAZIONE  AS NAZIONE"
                            ' The LEFT JOIN attaches at most one address per customer. That
                            ' address is the top non-cancelled one ordered by PREDEFINITO
                            ' descending, so the default address is preferred. Customers without
                            ' an address still return, with null address columns.
                            SQL &= " from an_enti E LEFT JOIN an_enti_indi I ON I.CODICE = (SELECT TOP 1 EI.CODICE FROM an_enti_indi EI WHERE EI.ELEMENTO = E.CODICE AND (STATO IS NULL OR STATO = '') ORDER BY EI.PREDEFINITO DESC) "
                            ' Keeps only active customers that are their own billing customer and
                            ' whose VAT number matches DISP. DISP is first limited to
                            ' alphanumerics, and its single quotes are doubled.
                            SQL &= " WHERE (E.STATO IS NULL OR E.STATO = '') AND E.TIPO = 'CLIENTE' AND E.CODICE = CLIENTEFATTURAZIONE " & " AND E.PARTITAIVA = '" & Utility.ValidateString(DISP, TelnoVan.TelnoVan.MatchType.AlphaNumeric).Replace("'", "''") & "'"
                            For Each Azienda In ListaAziende.Values
                                ' Each company has its own encrypted connection string. The Using
                                ' closes that connection before the next company is queried.
                                Using DBPGData = New Odbc.OdbcConnection(Utility.DecryptData(Azienda.DBGlobalString))
                                    Dim ListaDati As List(Of DataRow) = Nothing
                                    DBPGData.Open()
                                    Dim Enumeratore = Utility.GetIEnumerator(DBPGData, SQL, Nothing)
                                    While Enumeratore.MoveNext
                                        ' The list is created on the first matching row only. A
                                        ' company with no match therefore gets no entry in
                                        ' ListaClienti and is left out of both the product and the
                                        ' approve-all list.
                                        If ListaDati Is Nothing Then
                                            ' Each company's list starts with a Nothing entry,
                                            ' which stands for "no customer from this company".
                                            ' Later loops skip Nothing entries when building
                                            ' payloads and labels.
                                            ListaDati = New List(Of DataRow) From {Nothing}
                                            ListaClienti(Azienda.Codice) = ListaDati
                                        End If
                                        ' Overwrites the row's DITTA column with the company code
                                        ' the row was read from. Payloads and labels therefore
                                        ' identify the source database.
                                        Enumeratore.Current("DITTA") = Azienda.Codice
                                        ListaDati.Add(Enumeratore.Current)
                                    End While
                                End Using
                            Next
                            ' ListaRecord is built from the per-company lists by CartesianProduct.
                            ' Each item it yields is treated below as a set of rows, one button
                            ' per set.
                            Dim ListaRecord = ListaClienti.Values.CartesianProduct()
                            Dim i As Integer = 0
                            ' Full-width cells combined with the Mod 1 counters below mean every
                            ' button gets a row of its own.
                            Dim ColSize = Unit.Percentage(100)
                            Dim Tabella As New Table
                            Tabella.Width = Unit.Percentage(100)
                            Dim TR As New TableRow
                            Dim TC As New TableCell
                            TC.ColumnSpan = 1
                            TC.Width = Unit.Percentage(100)
                            TC.Text = If(Language.ContainsKey("intestappraccessoportale"), Language("intestappraccessoportale"), "intestappraccessoportale")
                            TC.Font.Bold = True
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TR.Cells.Add(TC)
                            Tabella.Rows.Add(TR)
                            TR = New TableRow()
                            Dim BTN As New HyperLink
                            BTN.BorderColor = colApp
                            BTN.BorderStyle = BorderStyle.Solid
                            BTN.BorderWidth = Unit.Pixel(1)
                            BTN.BackColor = colApp
                            BTN.Target = "_blank"
                            BTN.Width = Unit.Percentage(80)
                            BTN.Attributes("style") = StyleB
                            'chiave|data|azienda|utente|approvo|giustificativo|motivo|lista specifica delle ditte separate con ; 
                            Dim ditteDaApprovare = ""
                            For Each Riga In ListaClienti.Values
                                For Each DR In Riga
                                    If DR Is Nothing Then Continue For
                                    ditteDaApprovare &= DR("DITTA") & "|" & DR("CODICE") & ";"
                                Next
                            Next
                            ' Approve-all link: approval set to True, empty justification and
                            ' reason, and the full pair list as the company list.
                            Dim ObjLink = LinkApproval.Create(ObjTicket.Chiave, Date.Today, Login.Azienda, CodiceUtenteAssegnato, True, "", "", ditteDaApprovare.Trim(";"), Nothing)

                            BTN.NavigateUrl = hAddressApprove & "?r=" & ObjLink.Encrypted(Utility, key)
                            BTN.Controls.Add(New Literal With {.Mode = LiteralMode.PassThrough, .Text = "<br>" & If(Language.ContainsKey("approvatuttiaccessi"), Language("approvatuttiaccessi"), "approvatuttiaccessi").ToUpper & "<br>&nbsp;"})
                            TC = New TableCell
                            TC.Controls.Add(BTN)
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TC.Width = ColSize
                            TR.Cells.Add(TC)
                            ' (0+1) Mod 1 is 0, so the If always adds the current row and starts a
                            ' new one. Each button thus sits alone in a row.
                            i = (i + 1) Mod 1
                            If i = 0 Then
                                Tabella.Rows.Add(TR)
                                TR = New TableRow()
                            End If
                            ' The first item of the product is skipped, and the remaining
                            ' combinations are emitted in reverse order, one green button each.
                            For Each Riga In ListaRecord.Skip(1).Reverse
                                BTN = New HyperLink
                                BTN.BorderColor = colApp
                                BTN.BorderStyle = BorderStyle.Solid
                                BTN.BorderWidth = Unit.Pixel(1)
                                BTN.BackColor = colApp
                                BTN.Target = "_blank"
                                BTN.Width = Unit.Percentage(80)
                                BTN.Attributes("style") = StyleB
                                'chiave|data|azienda|utente|approvo|giustificativo|motivo|lista specifica delle ditte separate con ; 
                                Dim StringaAZCL = ""
                                ' The button's face is a white-text nested table with one line per
                                ' selected customer: company, "code - name", and the address when
                                ' one was joined.
                                Dim t As New Table With {.ForeColor = Drawing.Color.White}
                                Dim aziAggiunta = False
                                For Each DR In Riga
                                    If DR Is Nothing Then Continue For
                                    aziAggiunta = True
                                    StringaAZCL &= DR("DITTA") & "|" & DR("CODICE") & ";"
                                    Dim TabRW = New TableRow
                                    Dim TabCLW = New TableCell
                                    TabCLW.Text = DR("DITTA")
                                    TabCLW.Width = Unit.Pixel(100)
                                    TabRW.Cells.Add(TabCLW)
                                    TabCLW = New TableCell
                                    TabCLW.Text = DR("CODICE") & " - " & DR("RAGIONE")
                                    TabCLW.Width = Unit.Pixel(200)
                                    TabRW.Cells.Add(TabCLW)
                                    TabCLW = New TableCell
                                    ' Address text is built only when an address row exists. For
                                    ' example, INDIRIZZO "Via Roma", CIVICO "5", LOCALITA
                                    ' "Milano", CAP "20100", PROVINCIA "MI" gives "Via Roma 5,
                                    ' Milano 20100 (MI)". Empty number, postcode or province are
                                    ' omitted with their separators.
                                    If Not DBNull.Value.Equals(DR("INDIRIZZO")) Then
                                        TabCLW.Text = DR("INDIRIZZO")
                                        If DR("CIVICO").ToString.IsNotEmpty Then TabCLW.Text &= " " & DR("CIVICO")
                                        TabCLW.Text &= ", " & DR("LOCALITA")
                                        If DR("CAP").ToString.IsNotEmpty Then TabCLW.Text &= " " & DR("CAP")
                                        If DR("PROVINCIA").ToString.IsNotEmpty Then TabCLW.Text &= " (" & DR("PROVINCIA") & ")"
                                    End If
                                    TabCLW.Width = Unit.Pixel(400)
                                    TabRW.Cells.Add(TabCLW)
                                    t.Rows.Add(TabRW)
                                Next
                                BTN.Controls.Add(t)

                                ' This button's payload lists only the pairs of its own
                                ' combination, in the same "company|customer;..." form as the
                                ' approve-all link.
                                ObjLink = LinkApproval.Create(ObjTicket.Chiave, Date.Today, Login.Azienda, CodiceUtenteAssegnato, True, "", "", StringaAZCL.Trim(";"), Nothing)

                                BTN.NavigateUrl = hAddressApprove & "?r=" & ObjLink.Encrypted(Utility, key)

                                TC = New TableCell
                                TC.Controls.Add(BTN)
                                TC.HorizontalAlign = HorizontalAlign.Center
                                TC.Width = ColSize
                                TR.Cells.Add(TC)
                                i = (i + 1) Mod 1
                                If i = 0 Then
                                    Tabella.Rows.Add(TR)
                                    TR = New TableRow()
                                End If
                            Next
                            BTN = New HyperLink
                            BTN.BorderColor = colNonApp
                            BTN.BorderStyle = BorderStyle.Solid
                            BTN.BorderWidth = Unit.Pixel(1)
                            BTN.BackColor = colNonApp
                            BTN.Target = "_blank"
                            BTN.Width = Unit.Percentage(80)
                            BTN.Attributes("style") = StyleB
                            ' ParseQueryString("") gives an empty writable collection. Its
                            ' ToString emits the values URL-encoded as
                            ' d=...&k=...&c=...&u=...&a=0&e=.
                            Dim par = ParseQueryString("")
                            par("d") = Date.Today.ToIntStr()
                            par("k") = ObjTicket.Chiave
                            par("c") = Login.Azienda
                            par("u") = CodiceUtenteAssegnato
                            par("a") = "0"
                            par("e") = ""
                            ' The block payload has a=0 and an empty e. It is encrypted directly
                            ' rather than through LinkApproval.
                            Dim ReturnStringID = Utility.AES_Encrypt(par.ToString, key, TelnoVan.TelnoVan.AESKeySize.AES256)
                            If (ReturnStringID Is Nothing OrElse ReturnStringID.Trim = "") Then Throw New Exception("er_AES_Encrypt")

                            BTN.NavigateUrl = hAddressApprove & "?r=" & ReturnStringID
                            BTN.Text = If(Language.ContainsKey("bloccaaccesso"), Language("bloccaaccesso"), "bloccaaccesso").ToUpper
                            TC = New TableCell
                            TC.Controls.Add(BTN)
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TC.Width = ColSize
                            TR.Cells.Add(TC)
                            i = (i + 1) Mod 1
                            If i <> 0 Then
                                Do
                                    TC = New TableCell
                                    TC.Width = ColSize
                                    TR.Cells.Add(TC)
                                    i = (i + 1) Mod 1
                                Loop Until i = 0
                            End If
                            ' Adds the row holding the block button, which is always the last row
                            ' of the table.
                            Tabella.Rows.Add(TR)
                            Dim writer = New StringWriter()
                            Dim header As HTMLTextWriter = New HTMLTextWriter(writer)
                            Tabella.RenderControl(header)
                            ' The rendered table replaces TestoMail instead of being appended, so
                            ' the "<br/>" added earlier is not part of this category's output.
                            TestoMail = writer.ToString()
                        ' Dashboard access: a header spanning two columns, then one row with an
                        ' approve button and a block button side by side.
                        Case Categoria.ApprovazioneAccessoDashBoard


                            Dim ObjPegasoWeb As New FunzioniPegasoWeb(Login)
                            Dim ListaParametriAggiuntivi As List(Of ParametroAggiuntivoTicket) = RecuperaListaParametriAggGenTicket(DBData, DBDataTran, ObjTicket.Chiave)
                            ' As in the portal case, First throws when MAIL or APP is missing, and
                            ' the method then returns "".
                            Dim MAIL = ListaParametriAggiuntivi.First(Function(P As ParametroAggiuntivoTicket) P.Nome = "MAIL").Valore
                            Dim APP = ListaParametriAggiuntivi.First(Function(P As ParametroAggiuntivoTicket) P.Nome = "APP").Valore
                            'PRENDO TUTTE LE AZIENDEENTITA' E CERCO IL CLIENTE . SE TROVATO LO AGGIUNGO A DITTA | CLIENTE ALTRIMENTI INDIVIDUO SE LA "BASE DEL CLIENTE" è LA DITTA
                            '-> MI RECUPERO TUTTE LE AZIENDEENTITA' PER IL PEGASOWEB
                            Dim ParametriAziende = Utility.GetParameters("GestionePegasoWeb", "", True)
                            Dim i As Integer = 0
                            Dim ColSize = Unit.Percentage(50)
                            Dim Tabella As New Table
                            Tabella.Width = Unit.Percentage(100)
                            Dim TR As New TableRow
                            Dim TC As New TableCell
                            TC.ColumnSpan = 2
                            TC.Width = Unit.Percentage(100)
                            TC.Text = If(Language.ContainsKey("intestappraccessodashboard"), Language("intestappraccessodashboard"), "intestappraccessodashboard")
                            TC.Font.Bold = True
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TR.Cells.Add(TC)
                            Tabella.Rows.Add(TR)
                            TR = New TableRow()
                            Dim BTN As New HyperLink
                            BTN.BorderColor = colApp
                            BTN.BorderStyle = BorderStyle.Solid
                            BTN.BorderWidth = Unit.Pixel(1)
                            BTN.BackColor = colApp
                            BTN.Target = "_blank"
                            BTN.Width = Unit.Percentage(80)
                            BTN.Attributes("style") = StyleB
                            ' The approve payload goes through LinkApproval with approval True and
                            ' no company list or extra data.
                            Dim Obj = LinkApproval.Create(ObjTicket.Chiave, Date.Today, Login.Azienda, CodiceUtenteAssegnato, True, "", "", "", Nothing)
                            Dim StringaApprova As String
                            BTN.Text &= Language.Translate("approva", "")
                            StringaApprova = Obj.Encrypted(Utility, key)
                            If StringaApprova Is Nothing OrElse StringaApprova.Trim = "" Then Throw New Exception("er_AES_Encrypt")

                            BTN.NavigateUrl = hAddressApprove & "?r=" & StringaApprova
                            TC = New TableCell
                            TC.Controls.Add(BTN)
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TC.Width = ColSize
                            TR.Cells.Add(TC)
                            ' After the first button i becomes 1, so the row stays open for the
                            ' second button.
                            i = (i + 1) Mod 2
                            If i = 0 Then
                                Tabella.Rows.Add(TR)
                                TR = New TableRow()
                            End If
                            BTN = New HyperLink
                            BTN.BorderColor = colNonApp
                            BTN.BorderStyle = BorderStyle.Solid
                            BTN.BorderWidth = Unit.Pixel(1)
                            BTN.BackColor = colNonApp
                            BTN.Target = "_blank"
                            BTN.Width = Unit.Percentage(80)
                            BTN.Attributes("style") = StyleB
                            ' The block payload sets approval to False and attaches a new
                            ' DashboardApprovalExtra as its extra data.
                            Obj = LinkApproval.Create(ObjTicket.Chiave, Date.Today, Login.Azienda, CodiceUtenteAssegnato, False, "", "", "", New DashboardApprovalExtra)
                            StringaApprova = Obj.Encrypted(Utility, key)
                            If StringaApprova Is Nothing OrElse StringaApprova.Trim = "" Then Throw New Exception("er_AES_Encrypt")
                            BTN.NavigateUrl = hAddressApprove & "?r=" & StringaApprova
                            BTN.Text = If(Language.ContainsKey("bloccaaccesso"), Language("bloccaaccesso"), "bloccaaccesso")
                            TC = New TableCell
                            TC.Controls.Add(BTN)
                            TC.HorizontalAlign = HorizontalAlign.Center
                            TC.Width = ColSize
                            TR.Cells.Add(TC)
                            ' After the second button i is (1+1) Mod 2 = 0, so no padding cells
                            ' are added. The row holding both buttons is added just below.
                            i = (i + 1) Mod 2
                            If i <> 0 Then
                                Do
                                    TC = New TableCell
                                    TC.Width = ColSize
                                    TR.Cells.Add(TC)
                                    i = (i + 1) Mod 2
                                Loop Until i = 0
                            End If
                            Tabella.Rows.Add(TR)
                            Dim writer = New StringWriter()
                            Dim header As HTMLTextWriter = New HTMLTextWriter(writer)
                            Tabella.RenderControl(header)
                            ' As in the portal case, the rendered table replaces TestoMail,
                            ' dropping the leading "<br/>".
                            TestoMail = writer.ToString()
                    End Select
                End If
            End If
            ' Reached with "" whenever the outer conditions were not met, or with the built HTML
            ' otherwise.
            Return TestoMail
        Catch ex As Exception
            ' Every failure ends here, including parse errors, missing parameters, database errors
            ' and encryption failures. It is logged against the current user, and the caller
            ' receives "".
            Utility.LogRecord(ex, Login.Utente)
        End Try
        Return ""
    End Function

End Class
