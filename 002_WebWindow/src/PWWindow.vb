' A page control that turns one message object into a single popup window child during PreRender.
' A Hashtable of blocks keyed by TipoBloccoMov becomes a blocking notice, a grouped warning table
' or a yes/no question. A string key becomes a warning, error, question or information box, chosen
' by a marker inside the string. Question windows get client-side Yes/No scripts that re-post the
' current request's fields through AjaxExecute, with a confirmation flag or a caller-given suffix.
' All inputs come through the constructor and are read only in the PreRender handler, which logs
' any exception instead of throwing.
Imports TelnoVan.TelnoVan

Public Class PWWindow
    Inherits System.Web.UI.Control
    ''' <summary>
    ''' Passed to every popup window and to the TelnoVan helper; its Utente and ApplicazioneDelTab
    ''' fields also label the log entry when PreRender fails.
    ''' </summary>
    Dim Login As StrutturaLogin
    ''' <summary>
    ''' Maps message keys to display text. Every lookup below falls back to the key itself when it
    ''' is missing, so an untranslated key is shown as-is.
    ''' </summary>
    Dim Language As Dictionary(Of String, String)
    ''' <summary>
    ''' Only the MESSAGGIOCONFERMA entry is read. It must parse as a Boolean, otherwise
    ''' Boolean.Parse throws and the Catch logs it.
    ''' </summary>
    Dim ListaFunzioni As Dictionary(Of String, String)
    ''' <summary>
    ''' Either a Hashtable of block collections keyed by TipoBloccoMov or a message-key string.
    ''' Nothing here makes GetType throw, which lands in the Catch with no window added.
    ''' </summary>
    Dim Informazioni As Object
    ''' <summary>
    ''' Replaces %PARAMETRO% in translated messages and info titles. The blocking list uses each
    ''' block's own Parametri instead.
    ''' </summary>
    Dim Parametro As String
    Dim Request As System.Web.HttpRequest
    ''' <summary>
    ''' Container name passed as the second AjaxExecute argument. When empty it is filled from the
    ''' request's "container2" value at PreRender.
    ''' </summary>
    Dim AjaxContainer As String
    ''' <summary>
    ''' Window id. When non-empty it prefixes both actions with the two DeActivate calls and is
    ''' passed as a fourth AjaxExecute argument.
    ''' </summary>
    Dim DeactivateWindow As String
    ''' <summary>
    ''' When non-empty it replaces the default "&amp;confermato=true" or "&amp;confermatoblk=true"
    ''' suffix of the Yes request.
    ''' </summary>
    Dim UrlConfermato As String
    ''' <summary>
    ''' The No action is built only when this is non-empty. Otherwise ActionOnNo is never assigned
    ''' here.
    ''' </summary>
    Dim UrlConfermatoNO As String
    ''' <summary>
    ''' Client script run when the window closes. PreRender appends a semicolon if the trimmed text
    ''' lacks one, so it can be followed by further script.
    ''' </summary>
    Dim ScriptChiusura As String

    ''' <summary>
    ''' Only stores the arguments. Nothing is validated or built until PreRender, so the window's
    ''' content depends on the state these values have at that point.
    ''' </summary>
    Public Sub New(ByVal LoginValue As TelnoVan.TelnoVan.StrutturaLogin, ByVal LanguageValue As Dictionary(Of String, String), ByVal ListaFunzioniValue As Dictionary(Of String, String), ByVal InformazioniValue As Object, ByVal RequestValue As System.Web.HttpRequest, Optional ByVal ParametroValue As String = "", Optional ByVal AjaxContainerValue As String = "", Optional ByVal DeactivateWindowValue As String = "", Optional ByVal UrlConfermatoValue As String = "", Optional ByVal UrlConfermatoNOValue As String = "", Optional ByVal ScriptChiusuraValue As String = "")
        Login = LoginValue
        Language = LanguageValue
        ListaFunzioni = ListaFunzioniValue
        Informazioni = InformazioniValue
        Parametro = ParametroValue
        Request = RequestValue
        AjaxContainer = AjaxContainerValue
        DeactivateWindow = DeactivateWindowValue
        UrlConfermato = UrlConfermatoValue
        UrlConfermatoNO = UrlConfermatoNOValue
        ScriptChiusura = ScriptChiusuraValue
    End Sub

    ''' <summary>
    ''' Runs once per render. It classifies Informazioni into tipo, decides whether any window is
    ''' shown at all, and adds at most one window to Controls. A plain information message is shown
    ''' only when MESSAGGIOCONFERMA is true.
    ''' </summary>
    Private Sub WebWindow_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Created before the Try so the Catch block can use it for logging.
        Dim utility As New TelnoVan.TelnoVan(Login)
        Try
            ' The default indexer of HttpRequest searches query string, form, cookies and server
            ' variables, so "container2" may come from any of them.
            If AjaxContainer = "" AndAlso Request IsNot Nothing Then
                AjaxContainer = Request("container2")
            End If

            ' Default kind. It stays so when a Hashtable has no blocking or warning entries, or
            ' when a string carries none of the three markers.
            Dim tipo As String = "informazioni"
            Dim blocchi As New Hashtable()
            ' Exact type comparison: a subclass of Hashtable or String is treated as neither and
            ' keeps the "informazioni" kind.
            If Informazioni.GetType Is GetType(Hashtable) Then
                ' Hashtable.Clone is shallow, so the inner block collections are the caller's own
                ' objects; only the outer table is copied.
                blocchi = DirectCast(Informazioni.Clone(), Collections.Hashtable)
                ' Bloccante is tested first, so blocking entries win over warnings. Both keys must
                ' be present when reached: a missing one yields Nothing, the late-bound Count
                ' throws, and the Catch logs it.
                If blocchi(TipoBloccoMov.Bloccante).Count > 0 Then
                    tipo = "blk_bloccato"        
                ElseIf blocchi(TipoBloccoMov.Segnalazione).Count > 0 Then
                    tipo = "blk_segnalazione"
                End If
            ElseIf Informazioni.GetType Is GetType(String) Then
                ' The markers are searched anywhere in the string, in this order. For example
                ' "er_at_x" contains both "at_" and "er_" and becomes "attenzione".
                If (Informazioni & "").ToString.IndexOf("at_") <> -1 Then
                    tipo="attenzione"
                ElseIf (Informazioni & "").ToString.IndexOf("er_") <> -1 Then
                    tipo = "errore"
                ElseIf (Informazioni & "").ToString.IndexOf("dm_") <> -1 Then
                    tipo = "domanda"
                End If
            End If

            ' True means a window is produced. Every non-default kind sets it; the default kind
            ' needs MESSAGGIOCONFERMA parsed as true.
            Dim questionMessage As Boolean = False
            If tipo = "informazioni" Then
                If ListaFunzioni.ContainsKey("MESSAGGIOCONFERMA") Then
                    If Boolean.Parse(ListaFunzioni("MESSAGGIOCONFERMA")) Then
                        questionMessage = True
                    End If
                End If
            Else
                questionMessage = True
            End If

            ' Kinds are routed as follows: "blk_segnalazione" builds a grouped alert (or a plain
            ' question when the table is empty), "domanda" builds a question, and every other kind
            ' builds an InfoWindow.
            If questionMessage Then
                Select Case tipo
                    Case "blk_segnalazione"
                        ' Always true when tipo came from a Hashtable with warning entries. The
                        ' QuestionWindow branch below handles an empty cloned table.
                        If blocchi.Count > 0 Then
                            Dim messaggio As New AlertWindow(Login, "WindowQuestion")


                            ' The field itself is modified, so a later PreRender sees the
                            ' semicolon already present and does not add a second one. A trailing
                            ' space is kept before the added semicolon, as in "x  " becoming "x
                            ' ;".
                            If (Not ScriptChiusura Is Nothing AndAlso ScriptChiusura.Trim <> "") Then
                                If Not ScriptChiusura.Trim.EndsWith(";") Then
                                    ScriptChiusura &= ";"
                                End If
                                messaggio.OnCloseWindow=ScriptChiusura
                            End If

                            ' Wider than the question (400) and info (300/500) windows to fit the
                            ' grouped table.
                            messaggio.Width=600
                            messaggio.Title=If(Not Language.ContainsKey("blk_segnalazione"),"blk_segnalazione",Language("blk_segnalazione"))
                            ' Single-column table that becomes the window body. Each group adds a
                            ' bold header row followed by one row per block.
                            Dim numPagina As New Web.UI.WebControls.Table
                            numPagina.Width= Web.UI.WebControls.Unit.Percentage(100)
                            numPagina.CellSpacing=0 
                            numPagina.CellPadding=2
                            Dim numRiga As Web.UI.WebControls.TableRow=Nothing
                            Dim numCelle As Web.UI.WebControls.TableCell= Nothing
                            If blocchi.Count > 0 Then
                                ' Three groupings of warning blocks. They are rendered in the
                                ' order tab, par, od, whatever order the keys arrive in.
                                Dim tab As New Dictionary(Of String,List(Of TelnoVan.TelnoVan.ResultBlk))
                                Dim par As New Dictionary(Of String,List(Of TelnoVan.TelnoVan.ResultBlk))
                                Dim od As New Dictionary(Of String,List(Of TelnoVan.TelnoVan.ResultBlk))
                                Dim NumeroPrec As String=""
                                Dim voce As DictionaryEntry
                                ' Hashtable enumeration order is not defined, so groups and their
                                ' entries follow whatever order the table yields, not the numbers
                                ' in the keys.
                                For Each voce In blocchi(TipoBloccoMov.Segnalazione) 'divido i blocchi per parametro  
                                    ' Every prefix is stripped regardless of which one the key
                                    ' has. For example "EL_12" and "VA_12" both give "12" and
                                    ' share one group, while "PR_12" shares the number but goes to
                                    ' a different dictionary.
                                    NumeroPrec=voce.Key.ToString.Replace("EL_","").Replace("VA_","").Replace("PR_","").Replace("FE_","").Replace("OD_","")
                                    ' EL_, VA_ and FE_ keys all land in tab. A key with none of
                                    ' the five prefixes is skipped and never shown.
                                    If (voce.Key & "").trim.ToString.IndexOf("EL_") <> -1 OrElse (voce.Key & "").trim.ToString.IndexOf("VA_") <> -1 OrElse (voce.Key & "").trim.ToString.IndexOf("FE_") <> -1 Then
                                        If tab.ContainsKey(NumeroPrec) Then
                                            tab(NumeroPrec).Add(voce.Value)
                                        Else
                                            Dim lista As New List(Of TelnoVan.TelnoVan.ResultBlk) 
                                            lista.Add(voce.Value)
                                            tab.Add(NumeroPrec,lista)
                                        End If
                                    ElseIf (voce.Key & "").trim.ToString.IndexOf("PR_") <> -1 Then
                                        If par.ContainsKey(NumeroPrec) Then
                                            par(NumeroPrec).Add(voce.Value)
                                        Else
                                            Dim lista As New List(Of TelnoVan.TelnoVan.ResultBlk) 
                                            lista.Add(voce.Value)
                                            par.Add(NumeroPrec,lista)
                                        End If
                                    ElseIf (voce.Key.ToString.contains("OD_") = True) Then
                                        If od.ContainsKey(NumeroPrec) Then
                                            od(NumeroPrec).Add(voce.Value)
                                        Else
                                            Dim lista As New List(Of TelnoVan.TelnoVan.ResultBlk) 
                                            lista.Add(voce.Value)
                                            od.Add(NumeroPrec,lista)
                                        End If
                                    End If
                                Next
                                ' The three rendering loops are identical except for the
                                ' dictionary they read.
                                If Not tab Is Nothing AndAlso tab.Count > 0 Then
                                    ' Groups with an empty list produce no rows; lists are only
                                    ' created with one item, so that case does not arise from the
                                    ' grouping above.
                                    For Each paginablk As KeyValuePair(Of string,List(Of TelnoVan.TelnoVan.ResultBlk)) In tab
                                        If Not paginablk.Value Is Nothing AndAlso paginablk.Value.Count > 0 Then
                                            numRiga = New Web.UI.WebControls.TableRow 
                                            numRiga.CssClass="BoldCell"
                                            numCelle = New Web.UI.WebControls.TableCell 
                                            numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                            numCelle.Style.add("text-align","left")
                                            ' The header text comes from the first block of the
                                            ' group only. Later blocks in the same group do not
                                            ' change it.
                                            numCelle.Text=paginablk.Value(0).Parametri & paginablk.Value(0).Parametri2
                                            numRiga.Cells.Add(numCelle)
                                            numPagina.Rows.Add(numRiga)
                                            For Each blk As TelnoVan.TelnoVan.ResultBlk In paginablk.Value
                                                numRiga = New Web.UI.WebControls.TableRow 
                                                numCelle = New Web.UI.WebControls.TableCell
                                                numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                                numCelle.Style.add("text-align","left")
                                                ' The cell is new and empty, so += just sets the
                                                ' translated message. It is assigned to Text and not
                                                ' encoded here.
                                                numCelle.Text +=If (Not Language.ContainsKey(blk.Messaggi),blk.Messaggi,Language(blk.Messaggi)) 
                                                If (Not blk.Nota Is Nothing AndAlso blk.Nota.trim <> "") Then
                                                    ' Only the note is passed through ValidateString
                                                    ' with the Description match type. A note that is
                                                    ' empty or all blanks adds nothing.
                                                    numCelle.Text += ": " & utility.ValidateString(blk.Nota,MatchType.Description) & "<br/>"
                                                End If
                                                numRiga.Cells.Add(numCelle)
                                                numPagina.Rows.Add(numRiga)
                                            Next
                                        End If
                                    Next
                                End If
                                ' Rows for PR_ keys, built exactly as the group rows above.
                                If Not par Is Nothing AndAlso par.Count > 0 Then
                                    For Each paginablk As KeyValuePair(Of string,List(Of TelnoVan.TelnoVan.ResultBlk)) In par
                                        If Not paginablk.Value Is Nothing AndAlso paginablk.Value.Count > 0 Then
                                            numRiga = New Web.UI.WebControls.TableRow 
                                            numRiga.CssClass="BoldCell"
                                            numCelle = New Web.UI.WebControls.TableCell 
                                            numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                            numCelle.Style.add("text-align","left")
                                            numCelle.Text=paginablk.Value(0).Parametri & paginablk.Value(0).Parametri2
                                            numRiga.Cells.Add(numCelle)
                                            numPagina.Rows.Add(numRiga)
                                            For Each blk As TelnoVan.TelnoVan.ResultBlk In paginablk.Value
                                                numRiga = New Web.UI.WebControls.TableRow
                                                numCelle = New Web.UI.WebControls.TableCell
                                                numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                                numCelle.Style.add("text-align","left")
                                                numCelle.Text +=If (Not Language.ContainsKey(blk.Messaggi),blk.Messaggi,Language(blk.Messaggi)) 
                                                If (Not blk.Nota Is Nothing AndAlso blk.Nota.trim <> "") Then
                                                    numCelle.Text += ": " & utility.ValidateString(blk.Nota,MatchType.Description) & "<br/>"
                                                End If
                                                numRiga.Cells.Add(numCelle)
                                                numPagina.Rows.Add(numRiga)
                                            Next
                                        End If
                                    Next
                                End If
                                ' Rows for OD_ keys, built exactly as the group rows above.
                                If Not od Is Nothing AndAlso od.Count > 0 Then
                                    For Each paginablk As KeyValuePair(Of string,List(Of TelnoVan.TelnoVan.ResultBlk)) In od
                                        If Not paginablk.Value Is Nothing AndAlso paginablk.Value.Count > 0 Then
                                            numRiga = New Web.UI.WebControls.TableRow 
                                            numRiga.CssClass="BoldCell"
                                            numCelle = New Web.UI.WebControls.TableCell 
                                            numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                            numCelle.Style.add("text-align","left")
                                            numCelle.Text=paginablk.Value(0).Parametri & paginablk.Value(0).Parametri2
                                            numRiga.Cells.Add(numCelle)
                                            numPagina.Rows.Add(numRiga)
                                            For Each blk As TelnoVan.TelnoVan.ResultBlk In paginablk.Value
                                                numRiga = New Web.UI.WebControls.TableRow
                                                numCelle = New Web.UI.WebControls.TableCell
                                                numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                                numCelle.Style.add("text-align","left")
                                                numCelle.Text +=If (Not Language.ContainsKey(blk.Messaggi),blk.Messaggi,Language(blk.Messaggi)) 
                                                If (Not blk.Nota Is Nothing AndAlso blk.Nota.trim <> "") Then
                                                    numCelle.Text += ": " & utility.ValidateString(blk.Nota,MatchType.Description) & "<br/>"
                                                End If
                                                numRiga.Cells.Add(numCelle)
                                                numPagina.Rows.Add(numRiga)
                                            Next
                                        End If
                                    Next
                                End If
                            Else
                                ' Reached only when the cloned table is empty. It then uses
                                ' Informazioni as a text key, with %PARAMETRO% replaced.
                                numRiga = New Web.UI.WebControls.TableRow 
                                numCelle = New Web.UI.WebControls.TableCell 
                                numCelle.Width = Web.UI.WebControls.Unit.Percentage(100)
                                numCelle.Text &=If (Not Language.ContainsKey(Informazioni),Informazioni,Language(Informazioni)).Replace("%PARAMETRO%",Parametro)
                                numRiga.Cells.Add(numCelle)
                                numPagina.Rows.Add(numRiga)
                            End If
                            ' The window takes the whole table as its body, so rows added after
                            ' this line would still appear.
                            messaggio.Body=numPagina

                            ' Each field becomes a JavaScript fragment that closes and reopens the
                            ' quoted string passed to AjaxExecute. For example, field a=1 gives
                            ' &a='+ encodeURIComponent('1')+' and the final call reads
                            ' AjaxExecute('&a='+
                            ' encodeURIComponent('1')+'&confermatoblk=true',...).
                            Dim form As String=""  
                            If Request  IsNot nothing Then  
                                For Each key As String In Request.Form.Allkeys 
                                    ' Only the keys of Request.Form are listed, but each value is
                                    ' read through the general indexer, which may find a
                                    ' query-string value first. Values pass through ValidateString
                                    ' with the Url match type, keys through
                                    ' JavaScriptStringEncode.
                                    form &="&" & System.Web.HttpUtility.JavaScriptStringEncode(key) & "='+ encodeURIComponent('" & utility.ValidateString(If(Request (key)Is Nothing,"",Request (key)),MatchType.Url) & "')+'"
                                Next
                            End If
                        
                            Dim nomi As String=""  
                            Dim parUrl As String=""  
                            ' The custom suffix replaces the flag entirely, so the server gets no
                            ' confermatoblk flag unless UrlConfermato carries one.
                            If UrlConfermato<>"" Then 
                                nomi &= UrlConfermato
                            Else
                                nomi &= "&confermatoblk=true"
                            End If
                            ' The deactivation calls are placed before AjaxExecute so they run
                            ' before the request is sent. Without a window id, ActionOnYes starts
                            ' directly with the AjaxExecute call.
                            If DeactivateWindow<>"" Then
                                messaggio.ActionOnYes = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                            End If 
                            ' Only AjaxContainer is JavaScript-encoded at this point. The form
                            ' fragment and the suffix are inserted as built.
                            messaggio.ActionOnYes &="AjaxExecute('" & form & nomi & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"

                            ' The optional fourth argument is added before the call is closed by
                            ' the ");" below.
                            If DeactivateWindow<>"" Then
                                messaggio.ActionOnYes &=",'" & DeactivateWindow & "'"
                            End If
                            messaggio.ActionOnYes &=");"

                            ' Without UrlConfermatoNO there is no No action at all. The window
                            ' then relies on whatever default ActionOnNo has.
                            If UrlConfermatoNO<>"" Then 
                                If DeactivateWindow<>"" Then
                                    messaggio.ActionOnNo = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                                End If 
                                messaggio.ActionOnNo &="AjaxExecute('" & form & UrlConfermatoNO & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"
                         
                                If DeactivateWindow<>"" Then
                                    messaggio.ActionOnNo &=",'" & DeactivateWindow & "'"
                                End If
                                messaggio.ActionOnNo &=");"
                            End If

                            ' The only child added in this branch. Any earlier children of this
                            ' control are left in place.
                            Controls.Add(messaggio)
                        Else
                            ' A generic confirmation used for an empty blocks table. Its Message
                            ' treats Informazioni as a text key, which needs a string there.
                            Dim messaggio As New QuestionWindow(Login, "WindowQuestion")

                            If (Not ScriptChiusura Is Nothing AndAlso ScriptChiusura.Trim <> "") Then
                                If Not ScriptChiusura.Trim.EndsWith(";") Then
                                    ScriptChiusura &= ";"
                                End If
                                messaggio.OnCloseWindow = ScriptChiusura
                            End If

                            messaggio.Width = 400
                            messaggio.Height = 120
                            ' Title and message lookups follow the same fallback-to-key rule as in
                            ' the alert branch.
                            messaggio.Title = If(Not Language.ContainsKey("conferma"), "conferma", Language("conferma"))
                            messaggio.Message = If(Not Language.ContainsKey(Informazioni), Informazioni, Language(Informazioni)).Replace("%PARAMETRO%", Parametro)

                            Dim form As String = ""
                            If Request IsNot Nothing Then
                                For Each key As String In Request.Form.AllKeys
                                    form &= "&" & System.Web.HttpUtility.JavaScriptStringEncode(key) & "='+ encodeURIComponent('" & utility.ValidateString(If(Request(key) Is Nothing, "", Request(key)), MatchType.Url) & "')+'"
                                Next
                            End If
                            Dim nomi As String = ""
                            Dim par As String = ""
                            If UrlConfermato <> "" Then
                                nomi &= UrlConfermato
                            Else
                                ' Uses the plain confermato flag, unlike the "confermatoblk" flag
                                ' of the grouped alert, so the server can tell the two
                                ' confirmations apart.
                                nomi &= "&confermato=true"
                            End If
                            If DeactivateWindow <> "" Then
                                messaggio.ActionOnYes = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                            End If
                            ' Same Yes/No scripts as in the alert branch; only the default flag
                            ' differs.
                            messaggio.ActionOnYes &= "AjaxExecute('" & form & nomi & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"
                            If DeactivateWindow <> "" Then
                                messaggio.ActionOnYes &= ",'" & DeactivateWindow & "'"
                            End If
                            messaggio.ActionOnYes &= ");"

                            If UrlConfermatoNO <> "" Then
                                If DeactivateWindow <> "" Then
                                    messaggio.ActionOnNo = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                                End If
                                messaggio.ActionOnNo &= "AjaxExecute('" & form & UrlConfermatoNO & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"
                                If DeactivateWindow <> "" Then
                                    messaggio.ActionOnNo &= ",'" & DeactivateWindow & "'"
                                End If
                                messaggio.ActionOnNo &= ");"
                            End If

                            Controls.Add(messaggio)
                        End If
                    ' Reached for strings containing "dm_" (with no "at_" or "er_"). It builds the
                    ' same question window and scripts as the empty-table case.
                    Case "domanda"
                        Dim messaggio As New QuestionWindow(Login, "WindowQuestion")

                        If (Not ScriptChiusura Is Nothing AndAlso ScriptChiusura.Trim <> "") Then
                            If Not ScriptChiusura.Trim.EndsWith(";") Then
                                ScriptChiusura &= ";"
                            End If
                            messaggio.OnCloseWindow = ScriptChiusura
                        End If

                        messaggio.Width = 400
                        messaggio.Height = 120
                        messaggio.Title = If(Not Language.ContainsKey("conferma"), "conferma", Language("conferma"))
                        ' Informazioni is a String here, so it serves as both the lookup key and
                        ' the fallback text.
                        messaggio.Message = If(Not Language.ContainsKey(Informazioni), Informazioni, Language(Informazioni)).Replace("%PARAMETRO%", Parametro)
                                        
                        Dim form As String = ""
                        If Request IsNot Nothing Then
                            For Each key As String In Request.Form.AllKeys
                                form &= "&" & System.Web.HttpUtility.JavaScriptStringEncode(key) & "='+ encodeURIComponent('" & utility.ValidateString(If(Request(key) Is Nothing, "", Request(key)), MatchType.Url) & "')+'"
                            Next
                        End If
                        Dim nomi As String = ""
                        Dim par As String = ""
                        If UrlConfermato <> "" Then
                            nomi &= UrlConfermato
                        Else
                            nomi &= "&confermato=true"
                        End If
                        If DeactivateWindow <> "" Then
                            messaggio.ActionOnYes = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                        End If
                        messaggio.ActionOnYes &= "AjaxExecute('" & form & nomi & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"
                        If DeactivateWindow <> "" Then
                            messaggio.ActionOnYes &= ",'" & DeactivateWindow & "'"
                        End If
                        messaggio.ActionOnYes &= ");"

                        If UrlConfermatoNO <> "" Then
                            If DeactivateWindow <> "" Then
                                messaggio.ActionOnNo = "DeActivateActionKeyList('" & DeactivateWindow & "');DeActivateFunctionKeyList('tool" & DeactivateWindow & "');"
                            End If
                            messaggio.ActionOnNo &= "AjaxExecute('" & form & UrlConfermatoNO & "','" & System.Web.HttpUtility.JavaScriptStringEncode(AjaxContainer) & "','POST'"
                            If DeactivateWindow <> "" Then
                                messaggio.ActionOnNo &= ",'" & DeactivateWindow & "'"
                            End If
                            messaggio.ActionOnNo &= ");"
                        End If

                        Controls.Add(messaggio)

                    ' Covers informazioni, attenzione, errore and blk_bloccato. Each picks its own
                    ' window id, icon and title key, and none gets Yes/No scripts.
                    Case Else
                        ' Every kind that reaches this branch is one of the four tested below, so
                        ' messaggio is set before it is used.
                        Dim messaggio As InfoWindow = Nothing
                        If tipo = "informazioni" Then
                            messaggio = New InfoWindow(Login, "WindowInformazioni")
                            messaggio.Icon = Global.WebWindow.InfoWindow.IconType.Information
                            messaggio.Title = If(Not Language.ContainsKey("informazioni"), "informazioni", Language("informazioni"))
                        ElseIf tipo = "attenzione" Then
                            messaggio = New InfoWindow(Login, "WindowAttenzione")
                            messaggio.Icon = Global.WebWindow.InfoWindow.IconType.Warning
                            messaggio.Title = If(Not Language.ContainsKey("attenzione"), "attenzione", Language("attenzione"))
                        ElseIf tipo = "errore" Then
                            messaggio = New InfoWindow(Login, "WindowErrore")
                            messaggio.Icon = Global.WebWindow.InfoWindow.IconType.Error
                            messaggio.Title = If(Not Language.ContainsKey("errore"), "errore", Language("errore"))
                        ElseIf tipo = "blk_bloccato" Then
                            messaggio = New InfoWindow(Login, "WindowBlk")
                            messaggio.Icon = Global.WebWindow.InfoWindow.IconType.Warning
                            messaggio.Title = If(Not Language.ContainsKey("blk_bloccato"), "blk_bloccato", Language("blk_bloccato"))
                        End If

                        ' Same semicolon rule as in the question windows.
                        If (Not ScriptChiusura Is Nothing AndAlso ScriptChiusura.Trim <> "") Then
                            If Not ScriptChiusura.Trim.EndsWith(";") Then
                                ScriptChiusura &= ";"
                            End If
                            messaggio.OnCloseWindow = ScriptChiusura
                        End If

                        ' The blocking notice is wider (500) to hold its list of messages; the
                        ' other info kinds stay at 300.
                        messaggio.Width = 300
                        If tipo = "blk_bloccato" Then
                            messaggio.Width = 500
                        End If
                        messaggio.Height = 120
                        ' Applied after the title lookup, so a translated title may also carry
                        ' %PARAMETRO%.
                        messaggio.Title = messaggio.Title.Replace("%PARAMETRO%", Parametro)
                        ' Lists the blocking entries only; warning entries in the same table are
                        ' not shown in this window.
                        If tipo = "blk_bloccato" AndAlso blocchi.Count > 0 Then
                            For Each blk As DictionaryEntry In blocchi(TipoBloccoMov.Bloccante)
                                Dim AlertBlk As TelnoVan.TelnoVan.ResultBlk = blk.Value
                                ' Here %PARAMETRO% is replaced by each block's own Parametri, not
                                ' by the control's Parametro.
                                messaggio.Message &= If(Not Language.ContainsKey(AlertBlk.Messaggi), AlertBlk.Messaggi, Language(AlertBlk.Messaggi)).Replace("%PARAMETRO%", AlertBlk.Parametri) & "<br/>"
                                ' The note appears on its own line under the message and is passed
                                ' through ValidateString with the Description match type.
                                If AlertBlk.Nota<>"" Then messaggio.Message &= utility.ValidateString(AlertBlk.Nota,MatchType.Description) & "<br/>"
                                ' The height grows by 30 per entry from 120 while it is at most
                                ' 450. It reaches 450 after 11 entries and 480 after the 12th,
                                ' then stays there. For example, 3 entries give 210.
                                If messaggio.Height <= 450 Then messaggio.Height += 30
                            Next
                        Else 
                            ' Informazioni is used directly as a key. An untranslated string is
                            ' appended unchanged, with no %PARAMETRO% replacement.
                            If Language.ContainsKey(Informazioni) Then 
                                messaggio.Message &= Language(Informazioni).Replace("%PARAMETRO%",Parametro)
                            Else
                                messaggio.Message &= Informazioni 
                            End If
                        End If

                        ' As in the other branches, exactly one window is added by this pass.
                        Controls.Add(messaggio)
                End Select
            End If
        Catch ex As Exception
            ' Any failure above, such as a missing block key, a bad MESSAGGIOCONFERMA value or a
            ' Nothing Informazioni, is only logged. Any window added before the failure stays, and
            ' a failure before Controls.Add means no window appears.
            utility.LogRecord(ex,Login.Utente & " " & Login.ApplicazioneDelTab)
        End Try
    End Sub
End Class
