' Builds ASP.NET Web Forms input controls for configured additional parameters, and the JavaScript
' fragments that read those controls back into a query string. CreaInputDaConfig picks a control
' by Config.Tipo and prefills it. The value comes first from the entered values, then from the
' original values in edit mode, and for plain strings from the default. It also appends a
' name=value fragment to Out_Url and a value-only fragment to Out_UrlVal. GetUrl rebuilds the
' name=value fragment from the configuration alone, and RiempiDizDaRequest reads each KConf back
' from the request into a dictionary with the same keys the prefill looks up. Every fragment looks
' up its element as Contpadre, an underscore, then the control ID.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports TelnoVan.Extensions

Public Module PARenderer
    ''' <summary>
    ''' Crea un ASPControl a partire dal valore della configurazione passata
    ''' </summary>
    Public Function CreaInputDaConfig(Utility As TelnoVan.TelnoVan,
                                  Login As TelnoVan.TelnoVan.StrutturaLogin,
                                  ByRef Config As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg,
                                  ValoriImmessi As Dictionary(Of String, Object),
                                  Contpadre As String,
                                  ByRef Out_Url As String,
                                  ModModifica As Boolean,
                                  Optional ValoriOrigine As Dictionary(Of String, Object) = Nothing,
                                  Optional UsaDitta As Boolean = False,
                                  Optional ByRef Out_UrlVal As String = Nothing) As Control
        ' In edit mode a missing original dictionary becomes an empty one, so ContainsOrg can run
        ' without a null check. Outside edit mode ValoriOrigine may stay Nothing, which works only
        ' because every ContainsOrg call below sits after ModModifica in a short-circuiting
        ' AndAlso.
        If (ModModifica AndAlso ValoriOrigine Is Nothing) Then ValoriOrigine = New Dictionary(Of String, Object)

        ' A key counts as present only if it exists and its value is not Nothing. P is a suffix
        ' for the key. Passing Nothing leaves just KConf, because concatenating Nothing adds no
        ' characters.
        Dim ContainsObj As Func(Of PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg, String, Boolean) =
            Function(S, P) ValoriImmessi.ContainsKey(S.KConf & P) AndAlso ValoriImmessi(S.KConf & P) IsNot Nothing
        Dim ContainsImm As Func(Of PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg, Boolean) = Function(S) ContainsObj(S, Nothing)

        ' Same test as ContainsObj, run against the original values used to prefill in edit mode.
        Dim ContainsObjOrg As Func(Of PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg, String, Boolean) =
            Function(S, P) ValoriOrigine.ContainsKey(S.KConf & P) AndAlso ValoriOrigine(S.KConf & P) IsNot Nothing
        Dim ContainsOrg As Func(Of PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg, Boolean) = Function(S) ContainsObjOrg(S, Nothing)

        ' Each branch returns its own control, so the Out_Url/Out_UrlVal appends run once per
        ' call. An unknown Tipo reaches Case Else and throws before anything is appended.
        Select Case Config.Tipo
            Case "s" '"stringa"
                Dim TB As New TextBox
                TB.Width = Unit.Percentage(90)

                TB.ID = Config.KConf
                ' Prefill order: a value already entered wins, then the stored original in edit
                ' mode, then the configured default. Only this string branch has the default step.
                If (ContainsImm(Config)) Then
                    TB.Text = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    TB.Text = Utility.ValidateString(ValoriOrigine(Config.KConf), TelnoVan.TelnoVan.MatchType.stringa)
                ElseIf (Not String.IsNullOrWhiteSpace(Config.ValoreDefault)) Then
                    TB.Text = Config.ValoreDefault
                End If
                TB.Attributes("placeholder") = "Abc"
                TB.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TB.Enabled = Not Config.SolaLettura

                ' Each fragment closes a single-quoted JavaScript string, concatenates the
                ' element's encoded value, and reopens the quote. The caller must embed it inside
                ' a quoted string. With KConf "Nome" and Contpadre "P1" it yields &Nome='+
                ' encodeURIComponent($('P1_Nome').value)+'. Out_UrlVal gets the same expression
                ' without the "&Nome=" prefix.
                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Return TB


            Case "sp" '"stringa Lunga"
                Dim TA As New TextBox()
                TA.Width = Unit.Percentage(90)
                TA.ID = Config.KConf
                TA.TextMode = TextBoxMode.MultiLine
                TA.Rows = 3

                If (ContainsImm(Config)) Then
                    TA.Text = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    TA.Text = Utility.ValidateString(ValoriOrigine(Config.KConf), TelnoVan.TelnoVan.MatchType.stringa)
                End If
                TA.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TA.Enabled = Not Config.SolaLettura

                ' The long text is percent-encoded and then passed through escape(), so it is
                ' encoded twice. A space becomes %20 and then %2520, and whatever reads this
                ' parameter must undo both layers.
                Out_Url &= "&" & Config.KConf & "='+ escape(encodeURIComponent($('" & Contpadre & "_" & TA.ID & "').value))+'"
                Out_UrlVal &= "'+ escape(encodeURIComponent($('" & Contpadre & "_" & TA.ID & "').value))+'"
                Return TA


            Case "cl" '"colore"

                Dim PickColor As New HtmlControls.HtmlInputButton("color")
                PickColor.ID = Config.KConf

                If (ContainsImm(Config)) Then
                    ' The stored value is passed where ToHtml expects a System.Drawing.Color, so
                    ' it must convert to a Color at run time. Unlike the other inputs, a
                    ' non-mandatory picker gets no class at all.
                    PickColor.Value = System.Drawing.ColorTranslator.ToHtml(ValoriImmessi(Config.KConf))
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    PickColor.Value = System.Drawing.ColorTranslator.ToHtml(ValoriOrigine(Config.KConf))
                End If

                PickColor.Disabled = Config.SolaLettura
                If (Config.Obbligatorio) Then
                    PickColor.Attributes("class") = "InputRed"
                End If

                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & PickColor.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & PickColor.ID & "').value)+'"
                Return PickColor


            Case "i" 'Intero
                Dim TB As New TextBox
                ' Integer, year and decimal inputs differ only in the keystroke check mode, the
                ' placeholder and the year's 4-character limit. All three copy the stored value as
                ' is, with no ValidateString.
                TB.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")

                TB.ID = Config.KConf
                If (ContainsImm(Config)) Then
                    TB.Text = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    TB.Text = ValoriOrigine(Config.KConf)
                End If
                TB.Attributes("placeholder") = "123"
                TB.CssClass = If(Config.Obbligatorio, "InputRedRight", "InputWhiteRight")
                TB.Enabled = Not Config.SolaLettura

                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Return TB
            Case "y" 'Anno
                Dim TB As New TextBox
                TB.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'number');")

                TB.ID = Config.KConf
                TB.MaxLength = 4
                TB.Attributes("placeholder") = "1999"
                If (ContainsImm(Config)) Then
                    TB.Text = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    TB.Text = ValoriOrigine(Config.KConf)
                End If
                TB.CssClass = If(Config.Obbligatorio, "InputRedRight", "InputWhiteRight")
                TB.Enabled = Not Config.SolaLettura

                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Return TB
            Case "d" 'Decimale
                Dim TB As New TextBox
                TB.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'decimal');")
                TB.ID = Config.KConf
                If (ContainsImm(Config)) Then
                    TB.Text = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    TB.Text = ValoriOrigine(Config.KConf)
                End If
                TB.Attributes("placeholder") = "1.23"
                TB.CssClass = If(Config.Obbligatorio, "InputRedRight", "InputWhiteRight")
                TB.Enabled = Not Config.SolaLettura

                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & TB.ID & "').value)+'"
                Return TB
            Case "vl" 'ValoriLista
                ' A list-values parameter renders as an empty panel and adds no fragment, which
                ' matches GetUrl returning an empty string for "vl".
                Dim PP = New Panel()
                Return PP

            Case "c" 'Combo
                Dim DD As New DropDownList
                DD.ID = Config.KConf
                ' The blank first item gives the list a "nothing chosen" state, so an empty value
                ' can round-trip. Entries come from splitting ListaValori on commas with no
                ' trimming, so "A, B" yields "A" and " B". A prefilled value has to equal one of
                ' these entries exactly.
                DD.Items.Add(New ListItem("", ""))
                For Each RH As String In Config.ListaValori.Split(","c)
                    DD.Items.Add(New ListItem(RH, RH))
                Next
                If (ContainsImm(Config)) Then
                    DD.SelectedValue = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    DD.SelectedValue = ValoriOrigine(Config.KConf)
                End If
                DD.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                DD.Enabled = Not Config.SolaLettura
                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & DD.ID & "').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & DD.ID & "').value)+'"
                Return DD
            Case "rs", "rm", "rx" 'Request con singolo risultato, multiplo e singolo/multiplo

                'trovo la tabella giusta
                Dim PopUP As PopUpRicerca.PopupRicerca
                ' The match is case-insensitive. "dbdata" searches through Login.DBAziendaString
                ' and "dbsys" through Login.DBString. Any other value throws with the table and
                ' field names in the message, before any selection mode is set.
                Select Case Config.DbRiferimento.ToLower
                    Case "dbdata"
                        PopUP = New PopUpRicerca.PopupRicerca(Login, Config.KConf, Config.TabellaRiferimento, Contpadre & "_Container4", Login.DBAziendaString, Nothing, Contpadre & "_Container5", False, Nothing)
                    Case "dbsys"
                        PopUP = New PopUpRicerca.PopupRicerca(Login, Config.KConf, Config.TabellaRiferimento, Contpadre & "_Container4", Login.DBString, Nothing, Contpadre & "_Container5", False, Nothing)
                    Case Else
                        Throw New Exception("er_DB_rs_NonValido___" & Config.NomeTabella & "___" & Config.Campo)
                End Select


                ' The three codes share all setup and differ only in the selection mode given to
                ' the popup.
                Select Case Config.Tipo
                    Case "rs" 'Request con singolo risultato
                        PopUP.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Single

                    Case "rm" 'Request con risultato multiplo
                        PopUP.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Multiple

                    Case "rx" 'Request con risultato singolo/multiplo
                        PopUP.SelectionMode = PopUpRicerca.PopupRicerca.SelectionType.Mixed
                End Select

                PopUP.Width = Unit.Percentage(91)
                PopUP.FiltraDitta = UsaDitta

                PopUP.CodeField = Config.CodiceRiferimento
                PopUP.DescriptionField = Config.DescrizioneRiferimento

                PopUP.VisualizzaValue = PopUpRicerca.PopupRicerca.ModalitaVisualizza.CodiceDescrizione

                ' The popup is prefilled with the raw stored value, and it displays code plus
                ' description.
                If (ContainsImm(Config)) Then
                    PopUP.Value = ValoriImmessi(Config.KConf)
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    PopUP.Value = ValoriOrigine(Config.KConf)
                End If
                PopUP.HighLight = Config.Obbligatorio
                PopUP.Enable = Not Config.SolaLettura

                ' The fragment reads an element whose id is the popup ID plus "_Hidden", not the
                ' visible control. GetUrl builds that id from KConf, so the two agree only while
                ' the popup's ID equals Config.KConf.
                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & PopUP.ID & "_Hidden').value)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & PopUP.ID & "_Hidden').value)+'"
                Return PopUP

            Case "ti", "b" 'ticket
                Dim CB As New CheckBox
                CB.ID = Config.KConf
                ' The stored value goes through CBool, so it must convert to Boolean. The fragment
                ' below sends the checked property, which reaches the URL as the text true or
                ' false.
                If (ContainsImm(Config)) Then
                    CB.Checked = CBool(ValoriImmessi(Config.KConf))
                ElseIf (ModModifica AndAlso ContainsOrg(Config)) Then
                    CB.Checked = CBool(ValoriOrigine(Config.KConf))
                End If
                CB.Enabled = Not Config.SolaLettura

                Out_Url &= "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & CB.ID & "').checked)+'"
                Out_UrlVal &= "'+ encodeURIComponent($('" & Contpadre & "_" & CB.ID & "').checked)+'"
                Return CB

            Case "di" 'Data

                ' Both date branches call IsValidDate only after the value has been converted with
                ' CDate. A stored value that does not convert to a Date therefore throws instead
                ' of leaving the field empty.
                Dim SD As New SelezionaData.SelezionaData(Login, Config.KConf, Contpadre & "_Container5", False)
                If (ContainsImm(Config) AndAlso CDate(ValoriImmessi(Config.KConf)).IsValidDate()) Then
                    ' The picker is fed an eight-digit string, year then month then day, and never
                    ' gets a time part.
                    SD.Parse(CDate(ValoriImmessi(Config.KConf)).ToString("yyyyMMdd"))
                ElseIf (ModModifica AndAlso ContainsOrg(Config) AndAlso CDate(ValoriOrigine(Config.KConf)).IsValidDate()) Then
                    SD.Parse(CDate(ValoriOrigine(Config.KConf)).ToString("yyyyMMdd"))
                End If
                SD.HighLight = Config.Obbligatorio
                SD.Enable = Not Config.SolaLettura

                ' The date fragments come from SelezionaData rather than being built here. GetUrl
                ' passes Config.KConf where this line passes SD.ID, so the two agree only while
                ' those are equal.
                Out_Url &= SelezionaData.SelezionaData.GetRequest(Contpadre, SD.ID, Config.KConf)
                Out_UrlVal &= SelezionaData.SelezionaData.GetValueRequest(Contpadre, SD.ID)
                Return SD

            Case "dt" 'DataTime 
                Dim PP As New Panel()
                PP.Style("display") = "flex"
                PP.Style("align-items") = "center"

                ' Assigning Nothing to a Date gives Date.MinValue. The MinValue checks below use
                ' it as the "no value" marker, which keeps the date picker and both time boxes
                ' blank.
                Dim Dat As New Date
                Dat = Nothing
                If (ContainsImm(Config) AndAlso CDate(ValoriImmessi(Config.KConf)).IsValidDate()) Then
                    Dat = CDate(ValoriImmessi(Config.KConf))
                ElseIf (ModModifica AndAlso ContainsOrg(Config) AndAlso ContainsOrg(Config) AndAlso CDate(ValoriOrigine(Config.KConf)).IsValidDate()) Then
                    Dat = CDate(ValoriOrigine(Config.KConf))
                End If

                Dim SD As New SelezionaData.SelezionaData(Login, Config.KConf, Contpadre & "_Container5", False)
                ' The picker receives only the date part. The hour and minute of the same value go
                ' into the two text boxes that follow.
                If (Not Dat.Equals(Date.MinValue)) Then SD.Parse(Dat.ToString("yyyyMMdd"))
                If (Config.Obbligatorio) Then SD.HighLight = True

                SD.Enable = Not Config.SolaLettura
                PP.Controls.Add(SD)
                PP.Controls.Add(New Literal() With {.Text = "&nbsp;"})

                Dim TBh As New TextBox()
                TBh.Style("width") = "3ch"
                TBh.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                ' The hour and minute boxes use the prefixes TextOra and TextMinuti in front of
                ' KConf. GetUrl rebuilds these exact ids, so renaming them here means changing
                ' them there too.
                TBh.ID = "TextOra" & Config.KConf
                ' "HH" is 24-hour, so 14:05 shows as 14 in the hour box and 05 in the minute box.
                If (Not Dat.Equals(Date.MinValue)) Then TBh.Text = Dat.ToString("HH")
                TBh.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TBh.Enabled = Not Config.SolaLettura
                PP.Controls.Add(TBh)
                PP.Controls.Add(New Label() With {.Text = "h&nbsp;"})

                Dim TBm As New TextBox
                TBm.Style("width") = "3ch"
                TBm.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                TBm.ID = "TextMinuti" & Config.KConf
                If (Not Dat.Equals(Date.MinValue)) Then TBm.Text = Dat.ToString("mm")
                TBm.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TBm.Enabled = Not Config.SolaLettura
                PP.Controls.Add(TBm)
                PP.Controls.Add(New Label() With {.Text = "m"})

                ' The hour and minute expressions are appended right after the date request with
                ' no separator between them. Whatever parses this parameter must split it by
                ' position.
                Out_Url &= SelezionaData.SelezionaData.GetRequest(Contpadre, SD.ID, Config.KConf) & "' + PadLeftNumber($('" & Contpadre & "_" & TBh.ID & "').value, 2) + PadLeftNumber($('" & Contpadre & "_" & TBm.ID & "').value, 2) +'"
                Out_UrlVal &= SelezionaData.SelezionaData.GetValueRequest(Contpadre, SD.ID) & "' + PadLeftNumber($('" & Contpadre & "_" & TBh.ID & "').value, 2) + PadLeftNumber($('" & Contpadre & "_" & TBm.ID & "').value, 2) +'"
                Return PP
            Case "t" 'Time 
                Dim PP As New Panel()

                Dim Dat As New Date
                Dat = Nothing
                If (ContainsImm(Config) AndAlso CDate(ValoriImmessi(Config.KConf)).IsValidDate()) Then
                    Dat = CDate(ValoriImmessi(Config.KConf))
                ElseIf (ModModifica AndAlso ContainsOrg(Config) AndAlso ContainsOrg(Config) AndAlso CDate(ValoriOrigine(Config.KConf)).IsValidDate()) Then
                    Dat = CDate(ValoriOrigine(Config.KConf))
                End If


                ' Time-only ids are KConf with an "_H" or "_M" suffix, unlike the
                ' TextOra/TextMinuti prefixes of the date-time branch. Its fragment joins the two
                ' parts with ':'.
                Dim TBh As New TextBox()
                TBh.Style("width") = "3ch"
                TBh.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'hour');")
                TBh.ID = Config.KConf & "_H"
                If (Not Dat.Equals(Date.MinValue)) Then TBh.Text = Dat.ToString("HH")
                TBh.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TBh.Enabled = Not Config.SolaLettura
                PP.Controls.Add(TBh)
                PP.Controls.Add(New Label() With {.Text = "h&nbsp;"})

                Dim TBm As New TextBox
                TBm.Style("width") = "3ch"
                TBm.Attributes.Add("onkeyup", "CheckTextBoxValue(this,'minute');")
                TBm.ID = Config.KConf & "_M"
                If (Not Dat.Equals(Date.MinValue)) Then TBm.Text = Dat.ToString("mm")
                TBm.CssClass = If(Config.Obbligatorio, "InputRed", "InputWhite")
                TBm.Enabled = Not Config.SolaLettura
                PP.Controls.Add(TBm)
                PP.Controls.Add(New Label() With {.Text = "m"})

                Out_Url &= "&" & Config.KConf & "='+ PadLeftNumber($('" & Contpadre & "_" & TBh.ID & "').value, 2) +':'+ PadLeftNumber($('" & Contpadre & "_" & TBm.ID & "').value, 2) +'"
                Out_UrlVal &= "'+ PadLeftNumber($('" & Contpadre & "_" & TBh.ID & "').value, 2) +':'+ PadLeftNumber($('" & Contpadre & "_" & TBm.ID & "').value, 2) +'"
                Return PP

            ' The thrown message ends with the raw type code, so a mistyped Tipo shows up in the
            ' error text.
            Case Else
                Throw New Exception("er_tipo_PA_non_supportato_" & Config.Tipo)
        End Select
    End Function
    ''' <summary>
    ''' Restituisce la stringa di request a seconda della modalità in cui è inserita l'informazione
    ''' </summary>
    ''' <param name="Config">Configurazione che vogliamo sapere</param>
    ''' <param name="Contpadre">Identificativo dell'elemento che deve contenere gli elementi html</param>
    Public Function GetUrl(ByRef Config As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg, Contpadre As String) As String
        ' Each branch must produce exactly the name=value fragment CreaInputDaConfig appends for
        ' the same Tipo. It can do so only because it assumes each control's ID equals
        ' Config.KConf or a fixed derivation of it. Adding a type means adding it in both places.
        Select Case Config.Tipo
            Case "s" 'stringa
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"
            Case "sp" 'stringa Lunga
                ' Keeps the same double encoding as the "sp" control, so both paths send
                ' identically encoded values.
                Return "&" & Config.KConf & "='+ escape(encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value))+'"
            Case "cl" 'Colore
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"

            Case "i" 'intero
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"
            Case "y" 'anno
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"
            Case "d" 'decimal
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"

            Case "vl" 'valoriLista
                Return ""
            Case "c" 'combo
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').value)+'"

            Case "rs", "rm", "rx" 'Request con singolo risultato, multiplo e singolo/multiplo
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "_Hidden').value)+'"

            Case "ti", "b" 'ticket
                Return "&" & Config.KConf & "='+ encodeURIComponent($('" & Contpadre & "_" & Config.KConf & "').checked)+'"

            Case "di" 'Data 
                Return SelezionaData.SelezionaData.GetRequest(Contpadre, Config.KConf, Config.KConf)

            Case "dt" 'DataTime 
                ' Rebuilds the date-time ids from the TextOra and TextMinuti prefixes used when
                ' the controls were created.
                Return SelezionaData.SelezionaData.GetRequest(Contpadre, Config.KConf, Config.KConf) & "' + PadLeftNumber($('" & Contpadre & "_TextOra" & Config.KConf & "').value, 2) + PadLeftNumber($('" & Contpadre & "_TextMinuti" & Config.KConf & "').value, 2) +'"

            Case "t" 'Time 
                Return "&" & Config.KConf & "='+ PadLeftNumber($('" & Contpadre & "_" & Config.KConf & "_H').value, 2) +':'+ PadLeftNumber($('" & Contpadre & "_" & Config.KConf & "_M').value, 2) +'"
            Case Else
                Throw New Exception("er_tipo_PA_non_supportato_" & Config.Tipo)
        End Select
    End Function

    ''' <summary>
    ''' Crea un Dizionario Compatibile per gli eventuali Parametri aggiuntivi a partire da una pagina ASPX generata con la funzione PARenderer.
    ''' </summary>
    ''' <param name="Request">Request dalla webform per cercare le informazioni</param>
    ''' <param name="Configs">Lista delle configurazioni dei parametri aggiuntivi</param>
    Public Function RiempiDizDaRequest(ByRef Request As System.Web.HttpRequest, ByRef Configs As List(Of PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg)) As Dictionary(Of String, Object)
        ' HttpRequest's indexer searches query string, form, cookies and server variables, so a
        ' KConf sent by the fragments above is found wherever it arrives. The resulting dictionary
        ' is keyed by KConf, the same keys CreaInputDaConfig checks in ValoriImmessi.
        Dim Out As New Dictionary(Of String, Object)

        For Each S As PWKernel.FunzioniParametriAggiuntivi.ConfigurazioneParametroAgg In Configs
            Dim V As Object = PWKernel.FunzioniParametriAggiuntivi.ParseObject(Request(S.KConf), S, False)
            ' Only non-Nothing results from ParseObject are stored. A parameter that is missing or
            ' yields Nothing is left out of the dictionary entirely rather than stored as an empty
            ' entry.
            If (V IsNot Nothing) Then Out(S.KConf) = V
        Next

        Return Out
    End Function
End Module
